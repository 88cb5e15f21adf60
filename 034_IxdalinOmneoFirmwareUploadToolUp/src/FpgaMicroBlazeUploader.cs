/*
 * Uploads a firmware image to one networked device as a step-by-step state machine, which a caller
 * advances by calling ExecuteUploadStep until it returns false. The registration type read from
 * the upload manager picks the control protocol, OCP or OCA. Each upload connects over that
 * protocol, puts the image in a shared TFTP server and asks the device to fetch it. It then
 * follows the device state through Updating, the end of the transfer and the return to operation,
 * and finally unlocks the firmware manager. Sessions, proxies and the TFTP registration live in
 * fields across steps and are released in Finish, or in Dispose if the upload is abandoned.
 * Callbacks for TFTP progress, device state, discovery and lost connections update those fields
 * between steps.
 */
using Ixdalin.CAP.OCP;
using Ixdalin.CAP.OCP.Data;
using Ixdalin.CAP.OCP.IBonjourServices;
using Ixdalin.CAP.OCP.Proxies;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.FirmwareUploadTool.Firmware.Interface;
using Ixdalin.Omneo.Helpers;
using Ixdalin.Omneo.Helpers.Tftp;
using Ixdalin.Omneo.HostInterface.Interfaces;
using Oca.HostInterface.Interfaces;
using Oca.Occ;
using Oca.Occ.ControlClasses;
using Oca.Occ.ControlClasses.Agents;
using Oca.Occ.ControlClasses.Workers.BlockMatrix;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.EventSubscription;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.Management;
using Oca.Occ.DataTypes.Network;
using Oca.Occ.Proxies.Managers.Events;
using Oca.Occ.Proxies.Events;
using Oca.Ocf;
using Oca.Ocp1;
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading;
using Managers = Oca.Occ.Proxies.Managers;
using Events = Oca.Occ.Proxies.Managers.Events;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload.FpgaMicroBlaze
{
  /// <summary>
  /// A derived type supplies only ComponentType and the base image file name, and each instance
  /// uploads one component to one host. The Idle and Connecting steps read HostOrIpAddress, Port,
  /// Secure, SetData and SetFirmwareUploadManager, and Start reads LocalIPAddress, so all of them
  /// must be set before the first ExecuteUploadStep.
  /// </summary>
  public abstract class FpgaMicroBlazeUploader : BaseClass
  {
    /// <summary>
    /// Raised with Preparing after a successful connect and with Failed or Succeeded from Finish.
    /// Both happen inside ExecuteUploadStep, so handlers run on the thread that drives the steps.
    /// </summary>
    public event EventHandler<UploadEventArgs> UploadStatus;
    /// <summary>
    /// Raised from the TFTP progress callback during the transfer, from WaitForStateOperational
    /// while the device works, and with 100 when the upload succeeds.
    /// </summary>
    public event EventHandler<ProgressEventArgs> UploadProgress;

    /// <summary>
    /// Steps normally advance in declaration order, and any failure jumps straight to Finished.
    /// Finished is the only state whose step returns false. Connecting stays put between retries,
    /// and each waiting state stays put until its condition is met or its limit passes.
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
    /// Name passed to every ObjectDisposedException that the public members throw after disposal.
    /// </summary>
    private const string OBJECT_NAME = "FpgaMicroBlazeUploader";
    private const string IMAGE_FILE_NAME_EXTENSION = ".dnt";
    /// <summary>
    /// Share of the 0 to 100 progress scale given to the TFTP transfer. The remaining 70 points are
    /// spent while waiting for the device to leave Updating.
    /// </summary>
    private const double DATA_TRANSPORT_PROGRESS_PART = 30d;
    /// <summary>
    /// Limit for the device to report Updating, counted from the first WaitingForStateUpdating
    /// step.
    /// </summary>
    private const int WAIT_UPDATING_TIME_OUT = 30000; //[ms]
    /// <summary>
    /// Used twice. The transfer limit is counted from the first WaitingForAllDataSent step. The
    /// operational limit is counted from the start of the Updating wait, so time spent on the
    /// transfer also counts against it.
    /// </summary>
    private const int WAIT_OPERATIONAL_TIME_OUT = 300000; //[ms]
    private const byte PROGRESS_INTERVAL_PERCENTAGE = 5;
    /// <summary>
    /// Failed attempts tolerated before the upload is marked failed. With 5, Connect runs at most
    /// six times.
    /// </summary>
    private static int MAX_RETRIES_CONNECT = 5;

    /// <summary>
    /// Prefix of the name under which the image is registered in the TFTP server. Start appends the
    /// host and the extension.
    /// </summary>
    private string m_baseImageFileName;
    private bool m_useIpV6;
    private string m_hostOrIpAddress;
    private int m_port;
    private IPAddress m_localIPAddress;
    private bool m_secure;
    /// <summary>
    /// Image bytes from SetData, kept by reference and handed to the TFTP server in Start. A null
    /// or empty array makes every Connect attempt fail.
    /// </summary>
    private byte[] m_data;
    private UploadState m_uploadState;
    /// <summary>
    /// True between a successful StartUsingServer and the matching StopUsingServer. Finish and
    /// Dispose test it so the shared server is released and the callbacks detached at most once.
    /// </summary>
    private bool m_bTftpServerInUse;
    /// <summary>
    /// Set by Connect only when the registration type is an OCP one. SessionID.INVALID means no
    /// open session, and it is restored by the lost-connection handler, by teardown and by
    /// reconnect attempts.
    /// </summary>
    private SessionID m_ocpSessionID;
    /// <summary>
    /// Counterpart of m_ocpSessionID for the OCA path, with OcaSessionID.Invalid as the no-session
    /// marker.
    /// </summary>
    private OcaSessionID m_ocaSessionID;
    /// <summary>
    /// Non-null while the image is registered in the TFTP server. The TFTP callbacks compare file
    /// names against it to skip events from other uploads sharing the server.
    /// </summary>
    private string m_imageFileName;
    /// <summary>
    /// Set by OnSessionFinished and awaited by WaitForAllDataSent. Being an auto-reset event, one
    /// Set releases one wait and then resets.
    /// </summary>
    private AutoResetEvent m_dataTransferFinished;
    /// <summary>
    /// Written before the event is set, so the waiting step reads the outcome that belongs to the
    /// signal.
    /// </summary>
    private TftpFinishedEventArgs.TftpFinishedState m_dataTransferFinishedState;
    private OcpDeviceManagerProxy m_ocpDeviceManagerProxy;
    private OcpFirmwareManagerProxy m_ocpFirmwareManagerProxy;
    private Managers.OcaDeviceManagerProxy m_ocaDeviceManagerProxy;
    private Managers.OcaFirmwareManagerProxy m_ocaFirmwareManagerProxy;
    private Managers.OcaSubscriptionManagerProxy m_ocaSubscriptionManagerProxy;
    /// <summary>
    /// Once set, this flag stays set and Finish reports Failed. Some failures, such as a failed
    /// EndUnlock, set it while still moving on to Finished the normal way.
    /// </summary>
    private bool m_bFailed;
    /// <summary>
    /// Set by the failsafe-discovery callback for this host and read only by
    /// WaitForStateOperational, which fails the upload and clears it.
    /// </summary>
    private bool m_bFailSafe;
    /// <summary>
    /// False until a state poll in WaitForStateOperational succeeds. After that, the state kept
    /// current by change events may trigger the unlock without another poll. It is reset when
    /// BeginUnlock cannot be sent, so the next attempt polls first.
    /// </summary>
    private bool m_bTrustEvents;
    /// <summary>
    /// DateTime.MinValue means not started. It is set on the first WaitingForStateUpdating step and
    /// never reset, so it anchors both the 30 s limit and the 300 s operational limit.
    /// </summary>
    private DateTime m_startWaitUpdatingTime;
    /// <summary>
    /// Start of the transfer wait, set on the first WaitingForAllDataSent step, with MinValue as
    /// the not-started marker.
    /// </summary>
    private DateTime m_startTransferTime;
    /// <summary>
    /// MinValue while no unlock request is outstanding. Otherwise it holds the time BeginUnlock was
    /// sent, which makes WaitForStateOperational look for the unlock response for up to 90 s.
    /// </summary>
    private DateTime m_startCommandTime;
    /// <summary>
    /// Handle returned by the OCP BeginUnlock. It is matched against the handles collected in
    /// m_receivedOcpResponses to know when EndUnlock can be called.
    /// </summary>
    private UInt32 m_ocpCommandHandle;
    /// <summary>
    /// Same role as m_ocpCommandHandle on the OCA path, matched against m_receivedOcaResponses.
    /// </summary>
    private OcaUint32 m_ocaCommandHandle;
    /// <summary>
    /// Handles of every OCP response seen while subscribed. The response callback fills it and
    /// WaitForStateOperational searches it, both under a lock on the list, and the list is cleared
    /// once the unlock handle is found.
    /// </summary>
    private List<UInt32> m_receivedOcpResponses;
    /// <summary>
    /// OCA counterpart of m_receivedOcpResponses, filled from the firmware manager proxy's
    /// responses.
    /// </summary>
    private List<OcaUint32> m_receivedOcaResponses;
    /// <summary>
    /// Service type string that picks the OCP or OCA branch in every step. It is read in Idle and
    /// replaced when discovery reports a different one. Any value matching neither branch ends the
    /// upload as failed.
    /// </summary>
    private string m_registrationType;
    /// <summary>
    /// Passed with the registration type to GetServiceBrowser whenever a connection is opened.
    /// </summary>
    private string m_domainName;

    private IFirmwareUploadManager m_firmwareUploadManager;
    private OcpDeviceState m_ocpDeviceState;
    private OcaDeviceState m_ocaDeviceState;

    /// <summary>
    /// Failed Connect attempts since the last success. A successful connect resets it to zero.
    /// </summary>
    int m_connectRetry;
    /// <summary>
    /// Local object added to the root block that receives the device manager's property-change
    /// notifications for the OCA subscription. Its StateChanged event updates m_ocaDeviceState.
    /// </summary>
    private Events.OcaDeviceManagerEventHandler m_ocaDeviceManagerEventHandler;
    /// <summary>
    /// Event and target method of the OCA subscription. They are kept so the same pair can be
    /// handed to RemoveSubscription in Finish and Dispose.
    /// </summary>
    private OcaEvent m_ocaEvent;
    private OcaMethod m_method;

    /// <summary>
    /// Component being uploaded. It is cast to OmneoComponent for log text and, on the OCA path,
    /// through UInt16 to OcaComponent for BeginPassiveComponentUpdate.
    /// </summary>
    public abstract OcpComponent ComponentType { get; }

    /// <summary>
    /// Fixed limit reported to callers. Like every accessor here, it throws ObjectDisposedException
    /// once the object has been disposed.
    /// </summary>
    public int MaximumConcurrentUploads { get { if (Disposed == false) { return 50; } else { throw new ObjectDisposedException(OBJECT_NAME); } } }
    public bool UseIpV6 { get { if (Disposed == false) { return m_useIpV6; } else { throw new ObjectDisposedException(OBJECT_NAME); } } set { if (Disposed == false) { m_useIpV6 = value; } else { throw new ObjectDisposedException(OBJECT_NAME); } } }
    public string HostOrIpAddress { get { if (Disposed == false) { return m_hostOrIpAddress; } else { throw new ObjectDisposedException(OBJECT_NAME); } } set { if (Disposed == false) { m_hostOrIpAddress = value; } else { throw new ObjectDisposedException(OBJECT_NAME); } } }
    /// <summary>
    /// Also changed by Connect and OnDeviceDiscovered when the device is found on another port, so
    /// later connect attempts use the new value.
    /// </summary>
    public int Port { get { if (Disposed == false) { return m_port; } else { throw new ObjectDisposedException(OBJECT_NAME); } } set { if (Disposed == false) { m_port = value; } else { throw new ObjectDisposedException(OBJECT_NAME); } } }
    /// <summary>
    /// Address passed to TftpServerHelper.StartUsingServer in Start.
    /// </summary>
    public IPAddress LocalIPAddress { get { if (Disposed == false) { return m_localIPAddress; } else { throw new ObjectDisposedException(OBJECT_NAME); } } set { if (Disposed == false) { m_localIPAddress = value; } else { throw new ObjectDisposedException(OBJECT_NAME); } } }
    /// <summary>
    /// Selects a secure connection on both protocol paths, and makes OnDeviceDiscovered replace a
    /// reported 9470 with 9471.
    /// </summary>
    public bool Secure { get { if (Disposed == false) { return m_secure; } else { throw new ObjectDisposedException(OBJECT_NAME); } } set { if (Disposed == false) { m_secure = value; } else { throw new ObjectDisposedException(OBJECT_NAME); } } }

    /// <summary>
    /// Timestamps start at DateTime.MinValue, the marker the wait steps test to start their clocks
    /// on first entry. The transfer event starts unsignalled, so WaitForAllDataSent blocks until
    /// OnSessionFinished sets it.
    /// </summary>
    protected FpgaMicroBlazeUploader(string baseImageFileName)
      : base()
    {
      m_baseImageFileName = baseImageFileName;
      m_dataTransferFinished = new AutoResetEvent(false);
      m_startWaitUpdatingTime = DateTime.MinValue;
      m_startTransferTime = DateTime.MinValue;
      m_startCommandTime = DateTime.MinValue;
      m_receivedOcpResponses = new List<UInt32>();
      m_receivedOcaResponses = new List<OcaUint32>();
    }

    /// <summary>
    /// Releases what an upload still holds when it is stopped before Finished: callbacks, proxies,
    /// the OCA subscription and root-block object, sessions and the TFTP registration. Each release
    /// has its own null or sentinel guard, so little is left to do after Finish has run. The base
    /// Dispose runs in the finally block and so runs even if a release throws.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      try
      {
        if (Disposed == false)
        {
          if (disposing)
          {
            // Undoes the subscriptions made in the Idle step, which stay attached when the upload
            // ends before the Finished step detaches them.
            OcpCommandHandlerController.Instance.ConnectionLost -= OnOcpConnectionLost;
            ((OcaCommandHandler)OcaCommandHandlerController.Instance).ConnectionLost -= OnOcaConnectionLost;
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
              // RemoveSubscription is a call to the device, so it is tried only while the OCA
              // session is valid, and before that session is disconnected below.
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
              // The handler object leaves the root block by its object number before it is
              // disposed, so the block no longer lists it.
              OcaBlock.RootBlock.RemoveObject(m_ocaDeviceManagerEventHandler.ObjectNumber);
              m_ocaDeviceManagerEventHandler.StateChanged -= OnOcaDeviceManagerStateChanged;
              m_ocaDeviceManagerEventHandler.Dispose();
            }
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
            // Withdraws the image from the shared TFTP server.
            if (m_imageFileName != null)
            {
              TftpServerHelper.RemoveData(m_imageFileName);
              m_imageFileName = null;
            }
            if (m_bTftpServerInUse == true)
            {
              TftpServerHelper.SessionFinished -= OnSessionFinished;
              TftpServerHelper.SessionProgress -= OnSessionProgress;
              TftpServerHelper.StopUsingServer();
              m_bTftpServerInUse = false;
            }
          }
          // These references and the wait handle are dropped even when disposing is false.
          m_ocpDeviceManagerProxy = null;
          m_ocpFirmwareManagerProxy = null;
          m_ocaSubscriptionManagerProxy = null;
          m_ocaDeviceManagerEventHandler = null;
          m_ocaDeviceManagerProxy = null;
          m_ocaFirmwareManagerProxy = null;
          m_dataTransferFinished.Close();
        }
      }
      finally
      {
        base.Dispose(disposing);
      }
    }

    /// <summary>
    /// Stores the image for the Connecting and Starting steps. It must be called before the first
    /// Connecting step, or that step counts as a failed attempt.
    /// </summary>
    public void SetData(byte[] data, int crc)
    {
      if (Disposed == false)
      {
        m_data = data;
      }
      else
      {
        throw new ObjectDisposedException(OBJECT_NAME);
      }
    }

    /// <summary>
    /// Runs one step and returns false only after Finished has released everything and reported the
    /// result. Waiting steps block inside the call, for about half a second per poll, up to 10 s
    /// for the transfer signal, or 90 s when an OCA unlock answers Locked. A caller can therefore
    /// loop without its own delay. Example for a cooperative device: Idle, Connecting and Starting
    /// take one call each, WaitingForStateUpdating a few calls, then the transfer and operational
    /// waits, and the call that runs Finished returns false.
    /// </summary>
    public bool ExecuteUploadStep()
    {
      if (Disposed == false)
      {
        bool bContinue = true;

        switch (m_uploadState)
        {
          case UploadState.Idle:
            // Connection-lost and discovery handlers are attached once here and detached in the
            // Finished branch, or in Dispose if the upload is stopped before Finished.
            OcpCommandHandlerController.Instance.ConnectionLost += OnOcpConnectionLost;
            ((OcaCommandHandler)OcaCommandHandlerController.Instance).ConnectionLost += OnOcaConnectionLost;
            if (m_firmwareUploadManager != null)
            {
              // Registration type and domain name are read once here. Without a manager both stay
              // null, so Connect logs an unknown registration type on every attempt and the upload
              // fails after its retries.
              m_registrationType = m_firmwareUploadManager.GetDeviceRegistrationType(HostOrIpAddress);
              m_domainName = m_firmwareUploadManager.GetDeviceDomainName(HostOrIpAddress);
              m_firmwareUploadManager.FailsafeDeviceDiscovered += OnFailsafeDeviceDiscovered;
              m_firmwareUploadManager.DeviceDiscovered += OnDeviceDiscovered;
            }
            // Only the state changes here; the first connect happens on the next call.
            m_uploadState = UploadState.Connecting;
            break;

          case UploadState.Connecting:            
            // On failure Connect leaves the state at Connecting, so each later call is another
            // attempt.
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

          case UploadState.Finished:
            // Callbacks are detached before Finish so that no discovery or lost-connection event
            // touches the fields Finish is clearing.
            OcpCommandHandlerController.Instance.ConnectionLost -= OnOcpConnectionLost;
            ((OcaCommandHandler)OcaCommandHandlerController.Instance).ConnectionLost -= OnOcaConnectionLost;
            if (m_firmwareUploadManager != null)
            {
              m_firmwareUploadManager.FailsafeDeviceDiscovered -= OnFailsafeDeviceDiscovered;
              m_firmwareUploadManager.DeviceDiscovered -= OnDeviceDiscovered;
            }
            Finish();
            bContinue = false;
            break;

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
    /// Opens one session, OCP or OCA according to m_registrationType. On success it reports
    /// Preparing and moves to Starting. On failure it stays in Connecting and counts the attempt:
    /// failures one to five raise m_connectRetry from 1 to 5, and the sixth finds 5 not below
    /// MAX_RETRIES_CONNECT and ends the upload as failed. Missing image data counts as a failed
    /// attempt before any connection is tried.
    /// </summary>
    private void Connect()
    {
      bool bSuccess = true;

      if (m_data == null || m_data.Length == 0)
      {
        OcfHostInterface.LogWarning("No data to be sent to {0}:{1} for component {2}", HostOrIpAddress, Port, (OmneoComponent)ComponentType);
        bSuccess = false;
      }
      if (bSuccess == true)
      {
        // Both OCP service types share this branch. The comparison ignores case and includes the
        // trailing dot of the service type.
        if ("_ocp._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase)
          || "_ocp-updt._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
        {
          OcfHostInterface.LogInfo("Trying to make a{0} connection to {1}:{2}", Secure ? " secure" : "n insecure", HostOrIpAddress, Port);
          IServiceBrowser serviceBrowser = null;
          if (m_firmwareUploadManager != null)
          {
            // The manager's browser for this registration type and domain is passed to Connect; it
            // stays null when there is no manager.
            serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as IServiceBrowser;
          }
          // Port is narrowed to UInt16, and Secure picks the secure connection.
          m_ocpSessionID = OcpCommandHandlerController.Instance.Connect(HostOrIpAddress, (UInt16)Port, Secure, false, serviceBrowser);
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
        else if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase)
          || FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
        {
          m_ocaSessionID = OcaSessionID.Invalid;
          OmneoServiceBrowser serviceBrowser = null;
          // The default identity for the pre-shared key is used unless a manager supplies its own.
          string pskIdentity = OmneoHostInterface.DefaultPskIdentity;
          if (m_firmwareUploadManager != null)
          {
            serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as OmneoServiceBrowser;
            pskIdentity = m_firmwareUploadManager.PskIdentity;
          }
          else
          {
            OcfHostInterface.LogWarning("Firmware manager == NULL");
          }
          // The host string is passed twice: as the address to connect to and as the later string
          // parameter of Ocp1ConnectParameters.
          OcaConnectParameters ocaConnectParameters = new Ocp1ConnectParameters(new OcaString(HostOrIpAddress), (OcaUint16)Port, SocketNetworkProtocolType.Tcp, serviceBrowser,
                                                                                new OcaString((HostOrIpAddress)), (OcaBoolean)Secure, new OcaString(pskIdentity));
          m_ocaSessionID = OcaCommandHandlerController.Instance.Connect(FirmwareUploadManagerHelpers.FWUT_OCA_NETWORK_ONO, ocaConnectParameters);
          if ((OcaSessionID.Invalid != m_ocaSessionID))
          {
            OcfHostInterface.LogInfo("Connected to {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocaSessionID);
            m_uploadState = UploadState.Starting;
          }
          else if (m_firmwareUploadManager != null)
          {
            // After a failed OCA connect, the port the manager now lists for the host replaces
            // Port if it differs, so the next attempt uses it. Example: Port 9470 with a manager
            // port of 9471 makes the next attempt connect to 9471. The attempt still counts as
            // failed.
            UInt16 udpServerPort = m_firmwareUploadManager.GetDevicePort(m_hostOrIpAddress);
            if (udpServerPort != Port)
            {
              OcfHostInterface.LogInfo("Device {0} detected a port change from port {1} to port {2}", HostOrIpAddress, Port, udpServerPort);
              Port = udpServerPort;
            }
            bSuccess = false;
          }
          else
          {
            bSuccess = false;
          }
        }
        else
        {
          OcfHostInterface.LogError("Unknown registration type {0} on {1}:{2}", m_registrationType, HostOrIpAddress, Port);
          bSuccess = false;
        }
      }

      if (bSuccess == true)
      {
        // Success clears the retry count and reports Preparing. On the OCA path the state was
        // already set to Starting above, and it is set again here.
        m_connectRetry = 0;
        NotifyUploadStatus(FirmwareUploadStatus.Preparing);
        m_uploadState = UploadState.Starting;
      }
      else
      {
        // Attempt counting: values 0 to 4 allow another try; at 5 the upload fails.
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
    /// Creates the proxies for the open session and starts using the shared TFTP server. It then
    /// checks the device state, registers the image under a per-host name, locks the device's
    /// firmware manager and asks the device to fetch the image. Any failed check sets m_bFailed and
    /// moves to Finished, which releases whatever was acquired so far. Success moves to
    /// WaitingForStateUpdating. Both protocol paths run the same sequence and differ in proxy types
    /// and request names.
    /// </summary>
    private void Start()
    {
      if ("_ocp._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase)
        || "_ocp-updt._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
      {
        // Starting from NOT_OPERATIONAL means a failed GetState logs that value rather than a
        // stale one.
        m_ocpDeviceState = OcpDeviceState.NOT_OPERATIONAL;
        SessionID ocpSessionID = m_ocpSessionID;

        if (SessionID.INVALID != ocpSessionID)
        {
          OcfHostInterface.LogInfo("Create proxies for {0}:{1} with sessionID: {2}", HostOrIpAddress, Port, ocpSessionID);
          // The device manager proxy's StateChanged keeps m_ocpDeviceState current between polls.
          m_ocpDeviceManagerProxy = new OcpDeviceManagerProxy(ocpSessionID, true);
          m_ocpDeviceManagerProxy.StateChanged += OnOcpDeviceStateChanged;
          m_ocpFirmwareManagerProxy = new OcpFirmwareManagerProxy(ocpSessionID, false);
          // The server is shared through TftpServerHelper. Callbacks are attached only when this
          // call succeeds, and m_bTftpServerInUse records that a StopUsingServer is owed.
          bool isOk = TftpServerHelper.StartUsingServer(m_localIPAddress, 5);
          if (isOk == true)
          {
            TftpServerHelper.SessionProgress += OnSessionProgress;
            TftpServerHelper.SessionFinished += OnSessionFinished;
            m_bTftpServerInUse = true;
          }
          else
          {
            OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. TFTP server not available.", (OmneoComponent)ComponentType, HostOrIpAddress, Port);
          }
          if (isOk == true)
          {
            OcpDeviceState ocpDeviceState;
            // One state read decides whether the upload may start; later steps poll again.
            OcpStatus ocpResponse = m_ocpDeviceManagerProxy.GetState(out ocpDeviceState);
            if (ocpResponse == OcpStatus.OK)
            {
              m_ocpDeviceState = ocpDeviceState;
            }
            // The device must report NOT_OPERATIONAL or OPERATIONAL. An ERROR flag beside either
            // one only logs a warning, and the upload proceeds as a recovery attempt.
            if ((ocpResponse != OcpStatus.OK) || ((m_ocpDeviceState.HasFlag(OcpDeviceState.NOT_OPERATIONAL) == false) && (m_ocpDeviceState.HasFlag(OcpDeviceState.OPERATIONAL) == false)))
            {
              isOk = false;
              OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. Device state request return code {3} and state {4}", (OmneoComponent)ComponentType, HostOrIpAddress, Port, ocpResponse, m_ocpDeviceState);
            }
            else if ((ocpResponse == OcpStatus.OK) && (m_ocpDeviceState.HasFlag(OcpDeviceState.ERROR) == true))
            {
              OcfHostInterface.LogWarning("Device {0}:{1} state is {2}. Attempting device recovery", HostOrIpAddress, Port, m_ocpDeviceState);
            }
          }
          if (isOk == true)
          {
            // Dots and colons in the host become underscores, giving one flat file name per host.
            // Example: base "img_" and host "cam.lab" give "img_cam_lab.dnt".
            m_imageFileName = m_baseImageFileName + HostOrIpAddress.Replace('.', '_').Replace(':', '_') + IMAGE_FILE_NAME_EXTENSION;
            // The log line below is written whether or not AddData succeeded; isOk decides what
            // happens next.
            isOk = TftpServerHelper.AddData(m_imageFileName, m_data);
            OcfHostInterface.LogInfo("Registered file '{0}' in TFTP server", m_imageFileName);
          }
          if (isOk == true)
          {
            OcfHostInterface.LogInfo("Starting {0} upload to {1}:{2}", (OmneoComponent)ComponentType, HostOrIpAddress, Port);
            // When Lock fails, the update request is skipped and the status check below logs a
            // second error carrying the lock result.
            OcpStatus ocpResponse = m_ocpFirmwareManagerProxy.Lock();

            if (ocpResponse == OcpStatus.OK)
            {
              // The device receives the TFTP endpoint and file name and fetches the image itself.
              ocpResponse = m_ocpFirmwareManagerProxy.BeginCAPModuleUpdate(TftpServerHelper.ServerEndPoint, m_imageFileName);
            }
            else
            {
              isOk = false;
              OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. FirmwareManager is locked by other controller.", (OmneoComponent)ComponentType, HostOrIpAddress, Port, ocpResponse);
            }
            if (ocpResponse != OcpStatus.OK)
            {
              isOk = false;
              OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. Start request return code {3}", (OmneoComponent)ComponentType, HostOrIpAddress, Port, ocpResponse);
            }
          }
          if (isOk == true)
          {
            // Once this is set, the next call begins the 30 s wait for the Updating state.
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
          // No valid OCP session to work with, so the upload ends as failed.
          m_bFailed = true;
          m_uploadState = UploadState.Finished;
        }
      }
      else if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase)
        || FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
      {
        // None is the starting value, logged if the first GetState fails.
        m_ocaDeviceState = OcaDeviceState.None;
        OcaSessionID ocaSessionID = m_ocaSessionID;

        if (OcaSessionID.Invalid != ocaSessionID)
        {
          m_ocaDeviceManagerProxy = new Managers.OcaDeviceManagerProxy(ocaSessionID);
          // A fresh object number is taken so the local handler does not collide with other
          // objects in the root block.
          m_ocaDeviceManagerEventHandler = new Events.OcaDeviceManagerEventHandler(OcaBlock.GetNewObjectNumber(), (OcaBoolean)false, new OcaString("DeviceManagerEventHandler"));
          OcaBlock.RootBlock.AddObject(m_ocaDeviceManagerEventHandler);
          m_ocaDeviceManagerEventHandler.StateChanged += OnOcaDeviceManagerStateChanged;
          m_ocaSubscriptionManagerProxy = new Managers.OcaSubscriptionManagerProxy(ocaSessionID);
          m_method = new OcaMethod(m_ocaDeviceManagerEventHandler.ObjectNumber, OcaEventHandler.OnEventMethodID);
          m_ocaEvent = new OcaEvent(m_ocaDeviceManagerProxy.TargetONo, OcaRootEventHandler.PropertyChangedEventID);
          // Subscribes the local handler, with reliable delivery, to the device manager's
          // property-changed event, so state changes reach OnOcaDeviceManagerStateChanged. The
          // status variable is reused by GetState below.
          OcaStatus ocaResponse = m_ocaSubscriptionManagerProxy.AddSubscription(m_ocaEvent, m_method, new OcaBlob(new OcaUint8[] { }), OcaNotificationDeliveryMode.Reliable, new Ocp1NetworkAddress(new OcaString(""), (OcaUint16)(UInt16)0));
          m_ocaFirmwareManagerProxy = new Managers.OcaFirmwareManagerProxy(ocaSessionID);

          bool isOk = TftpServerHelper.StartUsingServer(m_localIPAddress, 5);
          if (isOk == true)
          {
            TftpServerHelper.SessionProgress += OnSessionProgress;
            TftpServerHelper.SessionFinished += OnSessionFinished;
            m_bTftpServerInUse = true;
          }
          else
          {
            OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. TFTP server not available.", (OmneoComponent)ComponentType, HostOrIpAddress, Port);
          }
          if (isOk == true)
          {
            OcaDeviceState ocaDeviceState;
            // Reuses ocaResponse, replacing the subscription result with the GetState result.
            ocaResponse = m_ocaDeviceManagerProxy.GetState(out ocaDeviceState);
            if (ocaResponse == OcaStatus.Ok)
            {
              m_ocaDeviceState = ocaDeviceState;
            }
            // && binds tighter than ||, so this fails when GetState fails or when the state has
            // none of Initializing, Operational and Disabled. Example: Operational|Error passes
            // and only logs the recovery warning.
            if ((ocaResponse != OcaStatus.Ok)
              || (m_ocaDeviceState.HasFlag(OcaDeviceState.Initializing) == false)
              && (m_ocaDeviceState.HasFlag(OcaDeviceState.Operational) == false)
              && (m_ocaDeviceState.HasFlag(OcaDeviceState.Disabled) == false))
            {
              isOk = false;
              OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. Device state request return code {3} and state {4}", (OmneoComponent)ComponentType, HostOrIpAddress, Port, ocaResponse, m_ocaDeviceState);
            }
            else if ((ocaResponse == OcaStatus.Ok) && (m_ocaDeviceState.HasFlag(OcaDeviceState.Error) == true))
            {
              OcfHostInterface.LogWarning("Device {0}:{1} state is {2}. Attempting device recovery", HostOrIpAddress, Port, m_ocaDeviceState);
            }
          }
          if (isOk == true)
          {
            m_imageFileName = m_baseImageFileName + HostOrIpAddress.Replace('.', '_').Replace(':', '_') + IMAGE_FILE_NAME_EXTENSION;
            // Same per-host naming as the OCP path, so both paths register the same name for a
            // given host.
            isOk = TftpServerHelper.AddData(m_imageFileName, m_data);
            OcfHostInterface.LogInfo("Registered file '{0}' in TFTP server", m_imageFileName);
          }
          if (isOk == true)
          {
            OcfHostInterface.LogInfo("Starting {0} upload to {1}:{2}", (OmneoComponent)ComponentType, HostOrIpAddress, Port);
            // The OCA request takes the TFTP endpoint as an address string plus a port rather than
            // as an endpoint object.
            OcaUint16 udpPort = (OcaUint16)TftpServerHelper.ServerEndPoint.Port;
            Ocp1NetworkAddress networkAddress = new Ocp1NetworkAddress(new OcaString(TftpServerHelper.ServerEndPoint.Address.ToString()), udpPort);
            OcaString fwImageFilename = new OcaString(m_imageFileName);
            // The firmware manager must be locked before BeginPassiveComponentUpdate is sent.
            ocaResponse = m_ocaFirmwareManagerProxy.Lock();

            if (ocaResponse == OcaStatus.Ok)
            {
              // ComponentType goes through UInt16 to OcaComponent.
              ocaResponse = m_ocaFirmwareManagerProxy.BeginPassiveComponentUpdate((OcaComponent)(UInt16)ComponentType, networkAddress, fwImageFilename);
            }
            else
            {
              isOk = false;
              OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. FirmwareManager locked by other controller", (OmneoComponent)ComponentType, HostOrIpAddress, Port, ocaResponse);
            }
            if (ocaResponse != OcaStatus.Ok)
            {
              isOk = false;
              OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. Start request return code {3}", (OmneoComponent)ComponentType, HostOrIpAddress, Port, ocaResponse);
            }
          }
          if (isOk == true)
          {
            // Success hands over to the Updating wait, as on the OCP path.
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
          m_bFailed = true;
          m_uploadState = UploadState.Finished;
        }
      }
      else
      {
        OcfHostInterface.LogError("Unknown registration type {0} on {1}:{2}", m_registrationType, HostOrIpAddress, Port);
        m_bFailed = true;
        m_uploadState = UploadState.Finished;
      }
    }

    /// <summary>
    /// Updates the cached OCP state only for the current session. Events from another session are
    /// logged and ignored, and nothing is logged while no session is open.
    /// </summary>
    private void OnOcpDeviceStateChanged(object sender, OcpDeviceManagerProxy.StateChangedEventArgs e)
    {
      OcfHostInterface.LogInfo("OCP State change event received from {0} for session {1} state {2}", HostOrIpAddress, e.SessionID, e.State);
      if (m_ocpSessionID == e.SessionID)
      {
        m_ocpDeviceState = e.State;
      }
      else if (SessionID.INVALID != m_ocpSessionID)
      {
        OcfHostInterface.LogWarning("OCP State change received from {0} for session {1} where {2} expected", HostOrIpAddress, e.SessionID, m_ocpSessionID);
      }
    }

    /// <summary>
    /// Same session filter as the OCP handler, applied to OCA device manager state events.
    /// </summary>
    private void OnOcaDeviceManagerStateChanged(object sender, Events.OcaDeviceManagerStateChangedEventArgs e)
    {
      OcfHostInterface.LogInfo("OCA State change event received from {0} for session {1} state {2}", HostOrIpAddress, e.SessionID, e.DeviceState);
      if (m_ocaSessionID == e.SessionID)
      {
        m_ocaDeviceState = e.DeviceState;
      }
      else if (OcaSessionID.Invalid != m_ocaSessionID)
      {
        OcfHostInterface.LogWarning("OCA State change received from {0} for session {1} where {2} expected", HostOrIpAddress, e.SessionID, m_ocaSessionID);
      }
    }

    /// <summary>
    /// Records every OCP response handle so WaitForStateOperational can tell when its BeginUnlock
    /// has been answered. The list is shared with that step, hence the lock.
    /// </summary>
    private void OnOcpResponseReceived(object sender, ResponseReceivedEventArgs e)
    {
      lock (m_receivedOcpResponses)
      {
        m_receivedOcpResponses.Add(e.Handle);
      }
    }

    /// <summary>
    /// OCA counterpart, fed only from the firmware manager proxy this upload subscribes to.
    /// </summary>
    private void OnOcaResponseReceived(object sender, Oca.Occ.Proxies.ResponseReceivedEventArgs e)
    {
      lock (m_receivedOcaResponses)
      {
        m_receivedOcaResponses.Add(e.Handle);
      }
    }

    /// <summary>
    /// Polls device state after the update request until it reports Updating, then moves to
    /// WaitingForAllDataSent. Each call polls once and sleeps 500 ms if nothing changed, so the 30
    /// s limit is checked about every half second. The upload fails when the session is no longer
    /// valid or the limit passes. The OCA path also requires the Error flag to be clear, while the
    /// OCP path accepts Updating alone.
    /// </summary>
    private void WaitForStateUpdating()
    {
      if ("_ocp._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase)
        || "_ocp-updt._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
      {
        // The first entry starts the clock. The same field later bounds WaitForStateOperational.
        if (DateTime.MinValue == m_startWaitUpdatingTime)
        {
          m_startWaitUpdatingTime = DateTime.Now;
        }
        DateTime dtNow = DateTime.Now;
        // A lost-connection callback may have invalidated the session between calls; that ends the
        // upload here.
        if (OcpCommandHandlerController.Instance.IsSessionIDValid(m_ocpSessionID) == true)
        {
          if ((dtNow - m_startWaitUpdatingTime).TotalMilliseconds <= WAIT_UPDATING_TIME_OUT)
          {
            OcpDeviceState ocpDeviceState;
            OcpStatus ocpResponse = m_ocpDeviceManagerProxy.GetState(out ocpDeviceState);
            if (ocpResponse == OcpStatus.OK)
            {
              m_ocpDeviceState = ocpDeviceState;
              if (m_ocpDeviceState.HasFlag(OcpDeviceState.UPDATING) == true)
              {
                OcfHostInterface.LogInfo("Device state on {0}:{1} now {2}", HostOrIpAddress, Port, m_ocpDeviceState);
                m_uploadState = UploadState.WaitingForAllDataSent;
              }
            }
            else
            {
              OcfHostInterface.LogWarning("Getting device state on {0} failed with {1}", HostOrIpAddress, ocpResponse);
            }
            if (UploadState.WaitingForAllDataSent != m_uploadState)
            {
              // The sleep is skipped once Updating is seen, so the transfer wait begins on the
              // very next call.
              Thread.Sleep(500);
            }
          }
          else
          {
            m_bFailed = true;
            m_uploadState = UploadState.Finished;
            // The logged state is the last one read, which may still come from Start if every poll
            // failed.
            OcfHostInterface.LogError("Device not in updating state to upload {0} on {1}:{2}, state is {3} for session {4}", (OmneoComponent)ComponentType, HostOrIpAddress, Port, m_ocpDeviceState, m_ocpSessionID);
          }
        }
        else
        {
          m_bFailed = true;
          m_uploadState = UploadState.Finished;
          OcfHostInterface.LogError("Device not in updating state to upload {0} on {1}:{2}, state is {3} for session {4}", (OmneoComponent)ComponentType, HostOrIpAddress, Port, m_ocpDeviceState, m_ocpSessionID);
        }
      }
      else if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase)
        || FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
      {
        if (DateTime.MinValue == m_startWaitUpdatingTime)
        {
          m_startWaitUpdatingTime = DateTime.Now;
        }
        DateTime dtNow = DateTime.Now;
        // The OCA validity result is cast to bool before comparison.
        if ((bool)OcaCommandHandlerController.Instance.IsSessionIDValid(m_ocaSessionID) == true)
        {
          if ((dtNow - m_startWaitUpdatingTime).TotalMilliseconds <= WAIT_UPDATING_TIME_OUT)
          {
            OcaDeviceState ocaDeviceState;
            OcaStatus ocaResponse = m_ocaDeviceManagerProxy.GetState(out ocaDeviceState);
            if (ocaResponse == OcaStatus.Ok)
            {
              m_ocaDeviceState = ocaDeviceState;
              // Bitwise test: Updating set and Error clear. Example: Updating|Error keeps polling
              // until Error clears or the 30 s limit passes.
              if ((((int)m_ocaDeviceState) & (int)OcaDeviceState.Updating) == ((int)OcaDeviceState.Updating) && (((int)m_ocaDeviceState) & (int)OcaDeviceState.Error) != ((int)OcaDeviceState.Error))
              {
                OcfHostInterface.LogInfo("Device state on {0}:{1} now {2}", HostOrIpAddress, Port, m_ocaDeviceState);
                m_uploadState = UploadState.WaitingForAllDataSent;
              }
            }
            else
            {
              OcfHostInterface.LogWarning("Getting device state on {0} failed with {1}", HostOrIpAddress, ocaResponse);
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
        OcfHostInterface.LogError("Unknown registration type {0} on {1}:{2}", m_registrationType, HostOrIpAddress, Port);
        m_bFailed = true;
        m_uploadState = UploadState.Finished;
      }
    }

    /// <summary>
    /// Waits for the TFTP session serving this image to end, blocking up to 10 s per call on the
    /// transfer event, with 300 s for the whole transfer from its first call. A Succeeded outcome
    /// moves on to WaitingForStateOperational, and any other outcome fails the upload. With no
    /// signal yet, the upload fails early if the cached state shows an error or a lost-connection
    /// callback dropped the session. Otherwise the next call waits again.
    /// </summary>
    private void WaitForAllDataSent()
    {
      if (DateTime.MinValue == m_startTransferTime)
      {
        m_startTransferTime = DateTime.Now;
      }
      if ((DateTime.Now - m_startTransferTime).TotalMilliseconds <= WAIT_OPERATIONAL_TIME_OUT)
      {
        // An auto-reset event stays signalled until a wait consumes it, so a transfer that ends
        // between calls is not missed.
        if (m_dataTransferFinished.WaitOne(10000) == true)
        {
          if (m_dataTransferFinishedState == TftpFinishedEventArgs.TftpFinishedState.Succeeded)
          {
            m_uploadState = UploadState.WaitingForStateOperational;
            OcfHostInterface.LogInfo("Sending data finished to upload {0} on {1}:{2}", (OmneoComponent)ComponentType, HostOrIpAddress, Port);
          }
          else
          {
            m_bFailed = true;
            m_uploadState = UploadState.Finished;
            OcfHostInterface.LogError("Sending data finished to upload {0} on {1}:{2} with error code {3}", (OmneoComponent)ComponentType, HostOrIpAddress, Port, m_dataTransferFinishedState);
          }
        }
        else
        {
          if ("_ocp._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase)
            || "_ocp-updt._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
          {
            // This step does not poll, so the state checked here comes only from StateChanged
            // events.
            if (m_ocpDeviceState.HasFlag(OcpDeviceState.ERROR) == true || SessionID.INVALID == m_ocpSessionID)
            {
              m_bFailed = true;
              m_uploadState = UploadState.Finished;
              OcfHostInterface.LogInfo("TFTP upload failed, device state on {0}:{1} now {2} session {3}", HostOrIpAddress, Port, m_ocpDeviceState, m_ocpSessionID);
            }
          }
          else if ((FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase)
            || FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            && (m_ocaDeviceState.HasFlag(OcaDeviceState.Error) == true || OcaSessionID.Invalid == m_ocaSessionID))
          {
            m_bFailed = true;
            m_uploadState = UploadState.Finished;
            OcfHostInterface.LogInfo("TFTP upload failed, device state on {0}:{1} now {2} session {3}", HostOrIpAddress, Port, m_ocaDeviceState, m_ocaSessionID);
          }
        }
      }
      else
      {
        m_bFailed = true;
        m_uploadState = UploadState.Finished;
        OcfHostInterface.LogError("Data not sent in time to upload {0} on {1}:{2}", (OmneoComponent)ComponentType, HostOrIpAddress, Port);
      }
    }

    /// <summary>
    /// After the transfer, waits for the device to leave Updating and then unlocks its firmware
    /// manager, ending in Finished. m_startCommandTime splits the work. While it is MinValue the
    /// step checks state (from events once trusted, otherwise by polling) and sends BeginUnlock
    /// once Updating has cleared; once it is set, the step looks for the unlock response and calls
    /// EndUnlock. A lost session is rebuilt in place. The 300 s limit runs from the start of the
    /// Updating wait.
    /// </summary>
    private void WaitForStateOperational()
    {
      DateTime dtNow = DateTime.Now;
      // Elapsed time since the Updating wait began, used both for progress and for the limit
      // below.
      double milliSecondsElapsed = (dtNow - m_startWaitUpdatingTime).TotalMilliseconds;

      if (milliSecondsElapsed <= WAIT_OPERATIONAL_TIME_OUT)
      {
        // Arguments give a start of 30, a span of 70 and the 300 s limit as the scale. No progress
        // is sent once the limit has passed.
        NotifyUploadProgress(ProgressCalculator.CalculateAsymptoticProgress(DATA_TRANSPORT_PROGRESS_PART, (100 - DATA_TRANSPORT_PROGRESS_PART), milliSecondsElapsed, WAIT_OPERATIONAL_TIME_OUT));
      }

      // A failsafe discovery for this host overrides every other check and fails the upload. The
      // flag is cleared afterwards.
      if (m_bFailSafe == true)
      {
        m_bFailed = true;
        m_uploadState = UploadState.Finished;
        OcfHostInterface.LogError("Device {0}:{1} has fallen into failsafe mode during upload of {2}", HostOrIpAddress, Port, (OmneoComponent)ComponentType);
        m_bFailSafe = false;
      }
      else if ("_ocp._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase)
        || "_ocp-updt._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
      {
        bool bUnlock = false;
        // MinValue means no unlock request is outstanding, so the state decides what to do next.
        if (DateTime.MinValue == m_startCommandTime)
        {
          if ((dtNow - m_startWaitUpdatingTime).TotalMilliseconds <= WAIT_OPERATIONAL_TIME_OUT)
          {
            // Once a poll has succeeded, event-driven state may trigger the unlock without another
            // round trip.
            if (m_bTrustEvents == true)
            {
              if (m_ocpDeviceState.HasFlag(OcpDeviceState.ERROR) == true)
              {
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
                OcfHostInterface.LogInfo("Wait for state Operational failed, device is in error (state on {0}:{1} now {2} session {3})", HostOrIpAddress, Port, m_ocpDeviceState, m_ocpSessionID);
              }
              else if (m_ocpDeviceState.HasFlag(OcpDeviceState.UPDATING) == false)
              {
                OcfHostInterface.LogInfo("EVENT: OcpDevice state on {0}:{1} now {2}", HostOrIpAddress, Port, m_ocpDeviceState);
                bUnlock = true;
              }
            }
            if (false == bUnlock)
            {
              // Polls only on a live session; otherwise the session is rebuilt in the branch
              // below.
              if ((SessionID.INVALID != m_ocpSessionID) && (OcpCommandHandlerController.Instance.IsSessionIDValid(m_ocpSessionID) == true))
              {
                OcpDeviceState ocpDeviceState;
                OcpStatus ocpResponse = m_ocpDeviceManagerProxy.GetState(out ocpDeviceState);
                if (ocpResponse == OcpStatus.OK)
                {
                  m_ocpDeviceState = ocpDeviceState;
                  // A successful poll makes later StateChanged events usable for the unlock
                  // decision.
                  m_bTrustEvents = true;
                  if (m_ocpDeviceState.HasFlag(OcpDeviceState.ERROR) == true)
                  {
                    m_bFailed = true;
                    m_uploadState = UploadState.Finished;
                    OcfHostInterface.LogInfo("Wait for state Operational failed, device is in error (state on {0}:{1} now {2} session {3})", HostOrIpAddress, Port, m_ocpDeviceState, m_ocpSessionID);
                  }
                  else if (m_ocpDeviceState.HasFlag(OcpDeviceState.UPDATING) == false)
                  {
                    OcfHostInterface.LogInfo("ACTIVE: OcpDevice state on {0}:{1} now {2}", HostOrIpAddress, Port, m_ocpDeviceState);
                    bUnlock = true;
                  }
                }
                if (false == bUnlock)
                {
                  // Waits half a second before the next call polls again.
                  Thread.Sleep(500);
                }
              }
              else
              {
                // The session is gone, so proxies and session are dropped and a new connection is
                // tried with the current Port and registration type. If it fails, the next call
                // tries again until the 300 s limit passes.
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
                  OcfHostInterface.LogInfo("Disconnected from {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
                  m_ocpSessionID = SessionID.INVALID;
                }
                OcfHostInterface.LogInfo("Connection lost, trying to make a{0} connection to {1}:{2}", Secure ? " secure" : "n insecure", HostOrIpAddress, Port);
                IServiceBrowser serviceBrowser = null;
                if (m_firmwareUploadManager != null)
                {
                  serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as IServiceBrowser;
                }
                // Same connect call as in Connect, but without the retry counter; the time limit
                // bounds the attempts instead.
                m_ocpSessionID = OcpCommandHandlerController.Instance.Connect(HostOrIpAddress, (UInt16)Port, Secure, false, serviceBrowser);
                SessionID ocpSessionID = m_ocpSessionID;
                if (SessionID.INVALID != ocpSessionID)
                {
                  OcfHostInterface.LogInfo("Connected to {0}:{1} (session = {2})", HostOrIpAddress, Port, ocpSessionID);
                  m_ocpDeviceManagerProxy = new OcpDeviceManagerProxy(ocpSessionID, true);
                  m_ocpDeviceManagerProxy.StateChanged += OnOcpDeviceStateChanged;
                  m_ocpFirmwareManagerProxy = new OcpFirmwareManagerProxy(ocpSessionID, false);
                }
                else
                {
                  OcfHostInterface.LogError("No {0} connection could be made to {1}:{2}", Secure ? "secure" : "insecure", HostOrIpAddress, Port);
                }
              }
            }
            if (true == bUnlock)
            {
              // Removing before adding leaves a single subscription, even when BeginUnlock is sent
              // more than once.
              OcpCommandHandlerController.Instance.ResponseReceived -= OnOcpResponseReceived;
              OcpCommandHandlerController.Instance.ResponseReceived += OnOcpResponseReceived;
              m_startCommandTime = DateTime.Now;
              // BeginUnlock returns at once with a handle, and the answer is collected in later
              // calls. If it cannot be sent, the timer is cleared and events are no longer
              // trusted, so the next call polls before trying again.
              if (m_ocpFirmwareManagerProxy.BeginUnlock(out m_ocpCommandHandle) == false)
              {
                m_startCommandTime = DateTime.MinValue;
                OcfHostInterface.LogWarning("ACTIVE: Unable to unlock OcpFirmwareManager with session {0} on {1}:{2} device state now {3}", m_ocpSessionID, HostOrIpAddress, Port, m_ocpDeviceState);
                m_bTrustEvents = false;
              }
            }
          }
          else
          {
            m_bFailed = true;
            m_uploadState = UploadState.Finished;
            OcfHostInterface.LogError("Device not in operational state in time after upload {0} on {1}:{2}", (OmneoComponent)ComponentType, HostOrIpAddress, Port);
          }
        }
        else
        {
          if (OcpCommandHandlerController.Instance.IsSessionIDValid(m_ocpSessionID) == true)
          {
            // The unlock response is awaited for up to 90 s. After that the timer is cleared, and
            // the next call goes back to checking state and may send BeginUnlock again while the
            // 300 s limit allows.
            if ((dtNow - m_startCommandTime).TotalMilliseconds <= 90000)
            {
              lock (m_receivedOcpResponses)
              {
                // Presence of the handle shows the answer has arrived, so EndUnlock can collect
                // it.
                if (m_receivedOcpResponses.Contains(m_ocpCommandHandle) == true)
                {
                  // Clearing also drops handles of unrelated responses collected meanwhile.
                  m_receivedOcpResponses.Clear();
                  OcpStatus ocpResponse = m_ocpFirmwareManagerProxy.EndUnlock(m_ocpCommandHandle);
                  if (ocpResponse != OcpStatus.OK)
                  {
                    // A failed EndUnlock marks the upload failed but still moves on to Finished.
                    m_bFailed = true;
                    OcfHostInterface.LogInfo("Failed to unlock, response {0} for {1} on {2}:{3}", ocpResponse, (OmneoComponent)ComponentType, HostOrIpAddress, Port);
                  }
                  else
                  {
                    OcfHostInterface.LogInfo("Did unlock (response {0}) for {1} on {2}:{3}", ocpResponse, (OmneoComponent)ComponentType, HostOrIpAddress, Port);
                  }
                  OcpCommandHandlerController.Instance.ResponseReceived -= OnOcpResponseReceived;
                  m_startCommandTime = DateTime.MinValue;
                  m_uploadState = UploadState.Finished;
                }
              }
            }
            else
            {
              OcfHostInterface.LogError("Timeout on waiting for unlock response {0} for {1}:{2}", (OmneoComponent)ComponentType, HostOrIpAddress, Port);
              m_startCommandTime = DateTime.MinValue;
            }
          }
          else
          {
            // A session lost while the response is awaited also clears the timer, so the next call
            // rebuilds the session through the polling branch.
            OcfHostInterface.LogError("Timeout on waiting for unlock response {0} for {1}:{2}", (OmneoComponent)ComponentType, HostOrIpAddress, Port);
            m_startCommandTime = DateTime.MinValue;
          }
        }
      }
      else if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase)
        || FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
      {
        bool bUnlock = false;
        if (DateTime.MinValue == m_startCommandTime)
        {
          // Same 300 s limit as the OCP path, measured from the start of the Updating wait.
          if ((dtNow - m_startWaitUpdatingTime).TotalMilliseconds <= WAIT_OPERATIONAL_TIME_OUT)
          {
            if (m_bTrustEvents == true)
            {
              if (m_ocaDeviceState.HasFlag(OcaDeviceState.Error) == true)
              {
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
                OcfHostInterface.LogInfo("Wait for state Operational failed, device is in error (state on {0}:{1} now {2} session {3})", HostOrIpAddress, Port, m_ocaDeviceState, m_ocaSessionID);
              }
              else if (m_ocaDeviceState.HasFlag(OcaDeviceState.Updating) == false)
              {
                OcfHostInterface.LogInfo("EVENT: OcaDevice state on {0}:{1} now {2}", HostOrIpAddress, Port, m_ocaDeviceState);
                bUnlock = true;
              }
            }
            if (false == bUnlock)
            {
              // The OCA validity result is cast to bool; an invalid marker or a dropped session
              // leads to the rebuild below.
              if ((OcaSessionID.Invalid != m_ocaSessionID) && ((bool)OcaCommandHandlerController.Instance.IsSessionIDValid(m_ocaSessionID) == true))
              {
                OcaDeviceState ocaDeviceState;
                OcaStatus ocaResponse = m_ocaDeviceManagerProxy.GetState(out ocaDeviceState);
                if (ocaResponse == OcaStatus.Ok)
                {
                  m_ocaDeviceState = ocaDeviceState;
                  m_bTrustEvents = true;
                  if (m_ocaDeviceState.HasFlag(OcaDeviceState.Error) == true)
                  {
                    m_bFailed = true;
                    m_uploadState = UploadState.Finished;
                    OcfHostInterface.LogInfo("Wait for state Operational failed, device is in error (state on {0}:{1} now {2} session {3})", HostOrIpAddress, Port, m_ocaDeviceState, m_ocaSessionID);
                  }
                  else if (m_ocaDeviceState.HasFlag(OcaDeviceState.Updating) == false)
                  {
                    OcfHostInterface.LogInfo("ACTIVE: OcaDevice state on {0}:{1} now {2}", HostOrIpAddress, Port, m_ocaDeviceState);
                    bUnlock = true;
                  }
                }
                if (false == bUnlock)
                {
                  Thread.Sleep(500);
                }
              }
              else
              {
                // Tears down the OCA objects in the same order as Finish, except that the
                // subscription is not removed because the session is already gone.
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
                if (OcaSessionID.Invalid != m_ocaSessionID)
                {
                  OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
                  OcfHostInterface.LogInfo("Disconnected from {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocaSessionID);
                  m_ocaSessionID = OcaSessionID.Invalid;
                }
                OcfHostInterface.LogInfo("OcaConnection lost, trying to make a{0} connection to {1}:{2}", Secure ? " secure" : "n insecure", HostOrIpAddress, Port);
                OmneoServiceBrowser serviceBrowser = null;
                string pskIdentity = OmneoHostInterface.DefaultPskIdentity;
                if (m_firmwareUploadManager != null)
                {
                  serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as OmneoServiceBrowser;
                  pskIdentity = m_firmwareUploadManager.PskIdentity;
                }
                else
                {
                  OcfHostInterface.LogWarning("Firmware manager == NULL");
                }
                OcaConnectParameters ocaConnectParameters = new Ocp1ConnectParameters(new OcaString(HostOrIpAddress), (OcaUint16)Port, SocketNetworkProtocolType.Tcp, serviceBrowser,
                                                                                      new OcaString((HostOrIpAddress)), (OcaBoolean)Secure, new OcaString(pskIdentity));
                // A successful reconnect recreates the proxies, the root-block handler object and
                // the subscription, as in Start.
                m_ocaSessionID = OcaCommandHandlerController.Instance.Connect(FirmwareUploadManagerHelpers.FWUT_OCA_NETWORK_ONO, ocaConnectParameters);
                OcaSessionID ocaSessionID = m_ocaSessionID;
                if (OcaSessionID.Invalid != ocaSessionID)
                {
                  OcfHostInterface.LogInfo("Connected to {0}:{1} (session = {2})", HostOrIpAddress, Port, ocaSessionID);
                  m_ocaDeviceManagerProxy = new Managers.OcaDeviceManagerProxy(ocaSessionID);
                  m_ocaDeviceManagerEventHandler = new Events.OcaDeviceManagerEventHandler(OcaBlock.GetNewObjectNumber(), (OcaBoolean)false, new OcaString("DeviceManagerEventHandler"));
                  OcaBlock.RootBlock.AddObject(m_ocaDeviceManagerEventHandler);
                  m_ocaDeviceManagerEventHandler.StateChanged += OnOcaDeviceManagerStateChanged;
                  m_ocaSubscriptionManagerProxy = new Managers.OcaSubscriptionManagerProxy(ocaSessionID);
                  m_method = new OcaMethod(m_ocaDeviceManagerEventHandler.ObjectNumber, OcaEventHandler.OnEventMethodID);
                  m_ocaEvent = new OcaEvent(m_ocaDeviceManagerProxy.TargetONo, OcaRootEventHandler.PropertyChangedEventID);
                  // Unlike Start, a failed subscription is logged here. Polling still works
                  // without it.
                  OcaStatus ocaResponse = m_ocaSubscriptionManagerProxy.AddSubscription(m_ocaEvent, m_method, new OcaBlob(new OcaUint8[] { }), OcaNotificationDeliveryMode.Reliable, new Ocp1NetworkAddress(new OcaString(""), (OcaUint16)(UInt16)0));
                  if (ocaResponse != OcaStatus.Ok)
                  {
                    OcfHostInterface.LogError("Failed to add device manager property changed event subscription. Result {0}", ocaResponse);
                  }
                  m_ocaFirmwareManagerProxy = new Managers.OcaFirmwareManagerProxy(ocaSessionID);
                }
                else
                {
                  OcfHostInterface.LogError("No {0} connection could be made to {1}:{2}", Secure ? "secure" : "insecure", HostOrIpAddress, Port);
                }
              }
            }
            if (true == bUnlock)
            {
              // The OCA path listens on the firmware manager proxy itself, so a proxy rebuilt
              // after a reconnect gets its own subscription here.
              m_ocaFirmwareManagerProxy.ResponseReceived += OnOcaResponseReceived;
              m_startCommandTime = DateTime.Now;
              // A failure clears the timer and distrusts events, as on the OCP path.
              if ((bool)m_ocaFirmwareManagerProxy.BeginUnlock(out m_ocaCommandHandle) == false)
              {
                m_startCommandTime = DateTime.MinValue;
                OcfHostInterface.LogWarning("ACTIVE: Unable to unlock OcaFirmwareManager with session {0} on {1}:{2} device state now {3}", m_ocaSessionID, HostOrIpAddress, Port, m_ocaDeviceState);
                m_bTrustEvents = false;
              }
            }
          }
          else
          {
            m_bFailed = true;
            m_uploadState = UploadState.Finished;
            OcfHostInterface.LogError("Device not in operational state in time after upload {0} on {1}:{2}", (OmneoComponent)ComponentType, HostOrIpAddress, Port);
          }
        }
        else
        {
          if ((bool)OcaCommandHandlerController.Instance.IsSessionIDValid(m_ocaSessionID) == true)
          {
            if ((dtNow - m_startCommandTime).TotalMilliseconds <= 90000)
            {
              lock (m_receivedOcaResponses)
              {
                if (m_receivedOcaResponses.Contains(m_ocaCommandHandle) == true)
                {
                  m_receivedOcaResponses.Clear();
                  // Collects the unlock result for the handle, and the result is logged whatever
                  // it is.
                  OcaStatus ocaResponse = m_ocaFirmwareManagerProxy.EndUnlock(m_ocaCommandHandle);
                  OcfHostInterface.LogInfo("End unlock response {0} for {1} on {2}:{3}", ocaResponse, (OmneoComponent)ComponentType, HostOrIpAddress, Port);
                  if (ocaResponse != OcaStatus.Ok)
                  {
                    // On Locked the step blocks for 90 s, then takes and releases the lock
                    // explicitly. Only a failed release marks the upload failed; a failed re-lock
                    // is logged and the upload finishes without setting the flag. Any other error
                    // marks failure directly.
                    if (OcaStatus.Locked == ocaResponse)
                    {
                      Thread.Sleep(90000);
                      ocaResponse = m_ocaFirmwareManagerProxy.Lock();
                      OcfHostInterface.LogWarning("Re-aquire lock response {0} for {1} on {2}:{3}", ocaResponse, (OmneoComponent)ComponentType, HostOrIpAddress, Port);
                      if (ocaResponse == OcaStatus.Ok)
                      {
                        ocaResponse = m_ocaFirmwareManagerProxy.Unlock();
                        OcfHostInterface.LogWarning("Drop lock response {0} for {1} on {2}:{3}", ocaResponse, (OmneoComponent)ComponentType, HostOrIpAddress, Port);
                        if (ocaResponse != OcaStatus.Ok)
                        {
                          m_bFailed = true;
                        }
                      }
                    }
                    else
                    {
                      m_bFailed = true;
                    }
                  }
                  // Detached from this proxy, which Finish disposes on the next call.
                  m_ocaFirmwareManagerProxy.ResponseReceived -= OnOcaResponseReceived;
                  m_startCommandTime = DateTime.MinValue;
                  m_uploadState = UploadState.Finished;
                }
              }
            }
            else
            {
              OcfHostInterface.LogError("Timeout on waiting for unlock response {0} for {1}:{2}", (OmneoComponent)ComponentType, HostOrIpAddress, Port);
              m_startCommandTime = DateTime.MinValue;
            }
          }
          else
          {
            OcfHostInterface.LogError("Timeout on waiting for unlock response {0} for {1}:{2}", (OmneoComponent)ComponentType, HostOrIpAddress, Port);
            m_startCommandTime = DateTime.MinValue;
          }
        }
      }
      else
      {
        OcfHostInterface.LogError("Unknown registration type {0} on {1}:{2}", m_registrationType, HostOrIpAddress, Port);
        m_bFailed = true;
        m_uploadState = UploadState.Finished;
      }
    }

    /// <summary>
    /// Releases everything the upload holds, in this order: TFTP file and server, response and
    /// state callbacks, proxies, the root-block handler object, the OCA subscription, then the
    /// sessions. After that it reports Failed or Succeeded. Every release is guarded, so Finish
    /// works whichever step ended the upload. Success also sends progress 100 after the Succeeded
    /// status.
    /// </summary>
    private void Finish()
    {
      if (m_imageFileName != null)
      {
        TftpServerHelper.RemoveData(m_imageFileName);
        OcfHostInterface.LogInfo("Removed file '{0}' from TFTP server", m_imageFileName);
        m_imageFileName = null;
      }
      if (m_bTftpServerInUse == true)
      {
        TftpServerHelper.SessionFinished -= OnSessionFinished;
        TftpServerHelper.SessionProgress -= OnSessionProgress;
        TftpServerHelper.StopUsingServer();
        m_bTftpServerInUse = false;
      }
      // Detaches the OCP response callback in case the upload ended while an unlock was
      // outstanding.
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
      if (m_ocaSubscriptionManagerProxy != null)
      {
        // The subscription is removed only while the OCA session is valid, and before that session
        // is disconnected below.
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
        OcfHostInterface.LogInfo("Disconnected from {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
        m_ocpSessionID = SessionID.INVALID;
      }
      if (OcaSessionID.Invalid != m_ocaSessionID)
      {
        OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
        OcfHostInterface.LogInfo("Disconnected from {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocaSessionID);
        m_ocaSessionID = OcaSessionID.Invalid;
      }
      // m_bFailed alone decides the reported outcome, whichever step set it.
      if (m_bFailed == true)
      {
        NotifyUploadStatus(FirmwareUploadStatus.Failed);
      }
      else
      {
        NotifyUploadStatus(FirmwareUploadStatus.Succeeded);
        NotifyUploadProgress(100d);
      }
    }

    /// <summary>
    /// Invoked synchronously. The arguments carry component, host and port, so a single handler can
    /// tell uploaders apart.
    /// </summary>
    private void NotifyUploadStatus(FirmwareUploadStatus status)
    {
      if (UploadStatus != null)
      {
        UploadStatus(this, new UploadEventArgs(ComponentType, HostOrIpAddress, Port, status));
      }
    }

    /// <summary>
    /// Same pattern as NotifyUploadStatus. It is called from TFTP callbacks as well as from the
    /// step thread.
    /// </summary>
    private void NotifyUploadProgress(double progress)
    {
      if (UploadProgress != null)
      {
        UploadProgress(this, new ProgressEventArgs(ComponentType, HostOrIpAddress, Port, progress));
      }
    }

    /// <summary>
    /// Filters by file name because the TFTP server is shared. The TFTP percentage, on a scale of
    /// 100, is given to the calculator with a start of 0 and a span of 30.
    /// </summary>
    private void OnSessionProgress(object sender, TftpProgressEventArgs e)
    {
      if (e.FileName.Equals(m_imageFileName) == true)
      {
        NotifyUploadProgress(ProgressCalculator.CalculateProgress(0d, DATA_TRANSPORT_PROGRESS_PART, e.Progress, 100d));
      }
    }

    /// <summary>
    /// The outcome is stored before Set so the waiting step reads the matching state. Events for
    /// other files are ignored.
    /// </summary>
    private void OnSessionFinished(object sender, TftpFinishedEventArgs e)
    {
      if (e.FileName.Equals(m_imageFileName) == true)
      {
        m_dataTransferFinishedState = e.State;
        if (m_dataTransferFinished.Set() == false)
        {
          OcfHostInterface.LogInfo("The data transfer finished event could not be signalled");
        }
      }
    }

    /// <summary>
    /// The host name must match HostOrIpAddress exactly and with case, unlike the case-insensitive
    /// match in OnDeviceDiscovered.
    /// </summary>
    private void OnFailsafeDeviceDiscovered(object sender, DiscoveredDeviceEventArgs e)
    {
      if (e.Added == true)
      {
        if (e.HostName == this.HostOrIpAddress)
        {
          m_bFailSafe = true;
        }
      }
    }

    /// <summary>
    /// Keeps Port and the registration type in step with discovery data for this host, matched by
    /// host name or IP address with case ignored. Example: a secure upload whose device is
    /// announced on 9470 sets Port to 9471. A changed registration type switches the protocol
    /// branch taken by the next step.
    /// </summary>
    private void OnDeviceDiscovered(object sender, DiscoveredDeviceEventArgs e)
    {
      if (Disposed == false && e.Added == true)
      {
        if (e.HostName.Equals(this.HostOrIpAddress, StringComparison.OrdinalIgnoreCase) == true
          || e.HostIpAddress.Equals(HostOrIpAddress, StringComparison.OrdinalIgnoreCase) == true)
        {
          UInt16 port = e.Port;

          if (9470 == port && m_secure == true)
          {
            port = 9471;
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
    /// Disconnects and invalidates the matching OCA session. The waiting steps then see the invalid
    /// marker or a failing IsSessionIDValid and react on their next call.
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
    /// Same as the OCA handler, for the OCP session.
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

    /// <summary>
    /// Must be called before the first step. Idle reads the registration type and domain name from
    /// this manager and subscribes to its discovery events; nothing is subscribed here.
    /// </summary>
    public void SetFirmwareUploadManager(IFirmwareUploadManager firmwareUploadManager)
    {
      m_firmwareUploadManager = firmwareUploadManager;
    }
  }
}
