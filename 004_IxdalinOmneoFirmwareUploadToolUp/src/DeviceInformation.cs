/*
 * Gathers firmware-relevant details about discovered devices and reports each one as a
 * PhysicalDevice through DeviceInformationReceived. RequestDeviceInfo queues a
 * GetDeviceInformation job on a worker pool, and the job picks a path by registration type. OCA
 * hosts are connected with ConnectToOcaDevice and queried by GetOcaDeviceInformation, OCP hosts
 * use ConnectToOcpDevice and GetOcpDeviceInformation, and Dante safe-mode entries are built from
 * discovery data alone by GetPhysicalDeviceInformation. Initialize must run before any request is
 * accepted. Teardown sets the shared m_bTerminating flag, which each stage checks so that queued
 * jobs and retry loops stop early. SendOcaUpdateProcess opens a short OCA session of its own to
 * start or end an update.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Linq;
using System.Net.NetworkInformation;
using System.Threading;
using Ixdalin.CAP.OCP;
using Ixdalin.CAP.OCP.Data;
using Ixdalin.CAP.OCP.IBonjourServices;
using Ixdalin.CAP.OCP.Proxies;
using Ixdalin.Omneo.Helpers;
using Ixdalin.Omneo.HostInterface.Interfaces;
using Ixdalin.Omneo.DataTypes;
using Oca.Occ.ControlClasses.Managers;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.Management;
using Oca.Occ.DataTypes.Network;
using Oca.Occ.DataTypes.Network.Control;
using Oca.Occ.Proxies.Agents;
using Oca.Occ.Proxies.Managers;
using Oca.Ocf;
using Oca.Ocp1;
using Oca.HostInterface.Interfaces;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// Holds one worker pool and one termination flag that every queued job shares;
    /// DeviceInformationReceived is raised from inside the queued job, not from the code that
    /// called RequestDeviceInfo.
    /// </summary>
    public class DeviceInformation : BaseClass
    {
        #region Constants
        /// <summary>
        /// Size handed to the ManagedThreadPool created in Initialize.
        /// </summary>
        private const int MAXCONNECTIONTHREADS = 50;
        /// <summary>
        /// Number of connection attempts given to both connect helpers, including the one made by
        /// SendOcaUpdateProcess; ConnectToOcpDevice doubles it to 6 when the default PSK identity
        /// is in use.
        /// </summary>
        private const int MAXGETDEVICEINFORETRYCOUNT = 3;
        #endregion

        #region Events
        /// <summary>
        /// Raised once per GetDeviceInformation job that produced a device, always with a success
        /// flag of true; failed connections, failed queries and unknown registration types raise
        /// nothing, so subscribers only ever see successes.
        /// </summary>
        public event EventHandler<PhysicalDeviceDiscoveryEventArgs> DeviceInformationReceived;
        #endregion

        #region Fields
        /// <summary>
        /// Null until Initialize and again after Teardown; RequestDeviceInfo drops requests while
        /// it is null.
        /// </summary>
        private ManagedThreadPool m_threadPool;

        /// <summary>
        /// May be null, and every use is guarded; it supplies the service browser for a
        /// registration type and the latest known port and registration type for a host.
        /// </summary>
        private IFirmwareUploadManager m_firmwareUploadManager;

        /// <summary>
        /// Flag to indicate we are terminating to stop retrieving device info
        /// </summary>
        private bool m_bTerminating;
        #endregion

        #region Constructor
        /// <summary>
        /// Only stores the manager; no pool exists until Initialize is called, so requests made
        /// before that are ignored.
        /// </summary>
        public DeviceInformation(IFirmwareUploadManager firmwareUploadManager)
        {
            m_firmwareUploadManager = firmwareUploadManager;
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Clears the termination flag so an instance can be used again after Teardown, then
        /// creates a fresh pool.
        /// </summary>
        public void Initialize()
        {
           m_bTerminating = false;
            m_threadPool = new ManagedThreadPool(MAXCONNECTIONTHREADS, 0);
        }

        /// <summary>
        /// The flag is set before the pool is terminated, so running jobs and retry loops, which
        /// test it after each step, stop instead of opening new connections; nulling the pool makes
        /// later requests no-ops.
        /// </summary>
        public void Teardown()
        {
            m_bTerminating = true;

            if (m_threadPool != null)
            {
                m_threadPool.Terminate();
                m_threadPool.Dispose();
                m_threadPool = null;
            }
        }

        /// <summary>
        /// Boxes the arguments into an object array whose positions GetDeviceInformation reads back
        /// by index, so the order here and there must stay identical; port, bSecure and modelID are
        /// unboxed with direct casts and must remain ushort, bool and uint. Requests made before
        /// Initialize or after Teardown starts are silently dropped.
        /// </summary>
        public void RequestDeviceInfo(string deviceName, string hostName, string hostIPAddress, ushort port, string registrationType, string domainName, bool bSecure, string pskIdentity, uint modelID, string serialNumber)
        {
            if (!m_bTerminating && m_threadPool != null)
            {
                m_threadPool.Execute(GetDeviceInformation, new object[] { deviceName, hostName, hostIPAddress, port, registrationType, domainName, bSecure, pskIdentity, modelID, serialNumber });
            }
        }

        /// <summary>
        /// Runs synchronously on the caller's thread: connects over OCA with up to three attempts,
        /// calls StartUpdateProcess or EndUpdateProcess on the firmware manager, then disconnects.
        /// Returns true only when the device answered OK; termination and a failed connection both
        /// return false.
        /// </summary>
        public bool SendOcaUpdateProcess(bool bStart, string hostName, ushort port, string registrationType, string domainName, bool bSecure, string pskIdentity)
        {
            // Starts as a failure so that every path that skips the device call yields false.
            OcaStatus ocaStatus = OcaStatus.ProcessingFailed;
            if (!m_bTerminating)
            {
                OcfHostInterface.LogInfo("Send {0}UpdateProcess to {1} registrationType={2}", bStart? "Start" : "End", hostName, registrationType);

                OcaSessionID sessionID = ConnectToOcaDevice(hostName, port, bSecure, registrationType, domainName, pskIdentity, MAXGETDEVICEINFORETRYCOUNT);
                if (OcaSessionID.Invalid != sessionID)
                {
                    OcaFirmwareManagerProxy firmwareManagerProxy = new OcaFirmwareManagerProxy(sessionID);
                    if (bStart)
	                {
		                ocaStatus = firmwareManagerProxy.StartUpdateProcess();
	                }
                    else
                    {
		                ocaStatus = firmwareManagerProxy.EndUpdateProcess();
	                }

                    // The session is closed whatever status came back, before the proxy is
                    // disposed.
                    OcaCommandHandlerController.Instance.Disconnect(sessionID);
                    firmwareManagerProxy.Dispose();
                    firmwareManagerProxy = null;
                }
            }

            return (ocaStatus == OcaStatus.OK);
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Retrieves the information associated with the device described by info
        /// and raises DeviceInformationReceived when it was retrieved
        /// </summary>
        /// <param name="info">
        /// Information about the device for which to retrieve information
        /// </param>
        private void GetDeviceInformation(object[] info)
        {
            // Checked again because a job can wait in the pool queue while Teardown runs.
            if (!m_bTerminating)
            {
                // Indices mirror the array built in RequestDeviceInfo; strings are read with as
                // and become null on a mismatch, while the value types use casts that throw if the
                // boxed type differs.
                string deviceName = info[0] as string;
                string hostName = info[1] as string;
                string ipAddress = info[2] as string;
                ushort port = (ushort)info[3];
                string registrationType = info[4] as string;
                string domainName = info[5] as string;
                bool bSecure = (bool)info[6];
                string pskIdentity = info[7] as string;
                uint modelID = (uint)info[8];
                string serialNumber = info[9] as string;
                bool bSucceeded = true;
                PhysicalDevice physicalDevice = null;
                bool bProcessed = true;

                // OCA service types, compared case-insensitively against the helper constants.
                if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(registrationType, StringComparison.OrdinalIgnoreCase)
                    || FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    OcfHostInterface.LogInfo("Get OCA device information for {0} {1} on {2} {3}", hostName, registrationType, ipAddress, port);
                    OcaSessionID sessionID = ConnectToOcaDevice(hostName, port, bSecure, registrationType, domainName, pskIdentity, MAXGETDEVICEINFORETRYCOUNT);
                    // An invalid session means every attempt failed or termination was seen; no
                    // device is built and no event is raised.
                    bProcessed = OcaSessionID.Invalid != sessionID;
                    if (bProcessed)
                    {
                        // The session is disconnected after the query whether or not a device came
                        // back, including when the device is rejected for its manufacturer code.
                        physicalDevice = GetOcaDeviceInformation(sessionID, hostName, port, registrationType, domainName, out bSucceeded);
                        OcaCommandHandlerController.Instance.Disconnect(sessionID);
                    }
                }
                else if ("_ocp._tcp.".Equals(registrationType, StringComparison.OrdinalIgnoreCase)
                    || "_ocp-updt._tcp.".Equals(registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    OcfHostInterface.LogInfo("Get OCP device information for {0} {1} on {2} {3}", hostName, registrationType, ipAddress, port);
                    // ConnectToOcpDevice derives the actual TCP port itself; port here is still
                    // the advertised one.
                    SessionID sessionID = ConnectToOcpDevice(hostName, port, bSecure, registrationType, domainName, pskIdentity, MAXGETDEVICEINFORETRYCOUNT);
                    bProcessed = SessionID.INVALID != sessionID;
                    if (bProcessed)
                    {
                        if (bSecure)
                        {
                            // The condition holds for every port except 9471, so a secure device
                            // advertised on 9470 is reported as 9471 and one on 5000 as 5001,
                            // while 9471 stays unchanged; this adjusted port is what the
                            // PhysicalDevice and the following log line carry.
                            if (port == 9470 || port != 9471)
                            {
                                port++;
                            }
                        }
                        physicalDevice = GetOcpDeviceInformation(sessionID, hostName, port, registrationType, domainName);
                        OcpCommandHandlerController.Instance.Disconnect(sessionID);
                        OcfHostInterface.LogInfo("Disconnect OCP device {0} {1} on {2} {3}", hostName, registrationType, ipAddress, port);
                    }
                }
                else if ("_dante-safe._udp.".Equals(registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    // Safe-mode entries are never contacted; the device is assembled from the
                    // discovery values and marked SafeDevice.
                    physicalDevice = GetPhysicalDeviceInformation(deviceName, hostName, ipAddress, modelID, port, registrationType, domainName, serialNumber, FirmwareUploadConnectionStatus.SafeDevice);
                }
                else
                {
                    // An unrecognised type ends the job without an event.
                    OcfHostInterface.LogWarning("Unknown or unexpected registration type {0}", registrationType);
                }
                // Only a built device is reported, and handlers run on the thread executing this
                // job.
                if (physicalDevice != null && DeviceInformationReceived != null)
                {
                    DeviceInformationReceived(this, new PhysicalDeviceDiscoveryEventArgs(true, physicalDevice));
                }
            }
        }

        /// <summary>
        /// Returns a connected OCP session, or SessionID.INVALID when all attempts fail or
        /// termination is seen. When pskIdentity matches the default identity, the attempt count
        /// doubles and attempts alternate between that identity and "CAP-PSK", keyed on the parity
        /// of the remaining count.
        /// </summary>
        private SessionID ConnectToOcpDevice(string hostName, ushort port, bool bSecure, string registrationType, string domainName, string pskIdentity, int retries)
        {
            SessionID sessionID = SessionID.INVALID;
            if (!m_bTerminating)
            {
                // The comparison ignores case, so any casing of the default identity turns on the
                // alternating scheme.
                if (pskIdentity.Equals(OmneoHostInterface.DefaultPskIdentity, StringComparison.OrdinalIgnoreCase))
                {
                    retries *= 2;
                }

                IServiceBrowser serviceBrowser = null;

                if (m_firmwareUploadManager != null)
                {
                    // A browser of any other type becomes null through the as cast.
                    serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(registrationType, domainName) as IServiceBrowser;
                }

                while (SessionID.INVALID == sessionID && (retries > 0 && !m_bTerminating))
                {
                    ushort ocpPort;
                    // Ports 9470 and 9471 are treated as a pair: secure connections always go to
                    // 9471 and plain ones to 9470, whichever was advertised. Any other port is
                    // used as is, or plus one when secure, e.g. 5000 becomes 5001.
                    if (9470 == port || 9471 == port)
                    {
                        if (bSecure)
                        {
                            ocpPort = 9471;
                        }
                        else
                        {
                            ocpPort = 9470;
                        }
                    }
                    else
                    {
                        ocpPort = (bSecure ? (ushort)(port + 1) : port);
                    }
                    // With the default identity, an even remaining count sends pskIdentity and an
                    // odd one sends "CAP-PSK"; starting at 6, attempts run default, CAP-PSK,
                    // default, CAP-PSK, default, CAP-PSK. A custom identity is sent on every
                    // attempt.
                    sessionID = OcpCommandHandlerController.Instance.Connect(hostName, ocpPort, bSecure, OmneoHostInterface.DefaultPskIdentity.Equals(pskIdentity, StringComparison.OrdinalIgnoreCase) && 1 == retries % 2 ? "CAP-PSK" : pskIdentity, 0 == retries ? serviceBrowser : null);
                    if (SessionID.INVALID == sessionID)
                    {
                        // Only the final failure, when no attempts remain, is logged as a warning;
                        // earlier failures are informational.
                        retries--;
                        if (0 == retries)
                        {
                            OcfHostInterface.LogWarning("Unable to connect to {0}, {1} retries left.", hostName, retries);
                        }
                        else
                        {
                            OcfHostInterface.LogInfo("Unable to connect to {0}, {1} retries left.", hostName, retries);
                        }
                        // No wait follows the last attempt or a termination request.
                        if (retries > 0 && !m_bTerminating)
                        {
                            // this is a mitigation against the possibilty that a device may 
                            // failover to cap-psk, but not if we are already using the cap-psk
                            // the delay is reset if either the pskidentity is something other than the default
                            // or if the next time through the loop, we are using a custom psk.

                            if (OmneoHostInterface.DefaultPskIdentity != pskIdentity || retries % 2 == 0)
                            {
                                // Tracing the default-identity case from 6: after the failure
                                // leaving 5, the CAP-PSK attempt follows at once, while the
                                // failures leaving 4 and 2 each wait five seconds. Each
                                // default/CAP-PSK pair therefore runs back to back, with a pause
                                // between pairs. A custom identity waits five seconds before every
                                // retry.
                                Thread.Sleep(5000);
                            }
                        }
                    }
                }
            }
            return sessionID;
        }

        /// <summary>
        /// Retrieves the information associated with the selected device
        /// </summary>
        /// <param name="sessionID">
        /// session ID representing the connection to the selected device
        /// </param>
        /// <returns>
        /// An instance of the PhysicalDevice class containing the retrieved information
        /// </returns>
        private PhysicalDevice GetOcpDeviceInformation(SessionID sessionID, string hostName, ushort port, string registrationType, string domainName)
        {
            PhysicalDevice physicalDevice = null;

            // Also rejects an invalid session, so a call without a live connection returns null.
            if (!m_bTerminating && SessionID.INVALID != sessionID)
            {
                OcpDeviceManagerProxy deviceManagerProxy = new OcpDeviceManagerProxy(sessionID, false);
                OcpFirmwareManagerProxy firmwareManagerProxy = new OcpFirmwareManagerProxy(sessionID, false);
                // The queries form a chain: each runs only while ocpStatus is OK, so the first
                // failing call skips all later ones and leads to the failure branch. Failures of
                // the MAC address and network configuration queries are reset to OK so the chain
                // continues.
                OcpStatus ocpStatus = OcpStatus.DeviceError;

                uint modelID = 0;
                ulong serialNumber = 0;
                ulong openstageSerialNumber = 0;
                string nodeName = null;
                string userInventoryCode = null;
                string role = null;
                string macAddressString = string.Empty;
                string ipAddress = null;
                ReadOnlyCollection<OcpVersion> ocpVersions = null;
                List<OcaVersion> ocaVersions = null;

                // The raw serial survives in openstageSerialNumber and as 16 upper-case hex digits
                // in macAddressString, e.g. 0x001C44ABCDEF becomes "0000001C44ABCDEF";
                // serialNumber itself is replaced later by the MAC value.
                ocpStatus = deviceManagerProxy.GetSerialNumber(out serialNumber);
                if (ocpStatus == OcpStatus.OK)
                {
                    // Format serial number in accordance with Openstage standard
                    openstageSerialNumber = serialNumber;

                    // Format serial number in accordance with Omneo standard
                    macAddressString = string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:X16}", serialNumber);
                }

                if (ocpStatus == OcpStatus.OK)
                {
                    ocpStatus = deviceManagerProxy.GetNodeName(out nodeName);
                }

                if (ocpStatus == OcpStatus.OK)
                {
                    ocpStatus = deviceManagerProxy.GetUserInventoryCode(out userInventoryCode);
                }

                if (ocpStatus == OcpStatus.OK)
                {
                    ocpStatus = deviceManagerProxy.GetRole(out role);
                }

                if (ocpStatus == OcpStatus.OK)
                {
                    ocpStatus = deviceManagerProxy.GetModelID(out modelID);
                }

                if (ocpStatus == OcpStatus.OK)
                {
                    PhysicalAddress macAddress = PhysicalAddress.None;

                    // serialNumber is then replaced by the MAC value, converted before the status
                    // is checked, and that value fills both ID parameters of the PhysicalDevice.
                    ocpStatus = deviceManagerProxy.GetMACAddress(out macAddress);

                    // store physical ID as the MAC address
                    serialNumber = UploadHelpers.MACAddressByteArrayToUInt64(macAddress.GetAddressBytes());
                    if (ocpStatus != OcpStatus.OK)
                    {
                        OcfHostInterface.LogInfo("DeviceInformation: Could not retrieve the MAC address of device {0}", hostName);
                        ocpStatus = OcpStatus.OK;   // not critical for enumeration so continue on .
                    }
                }
                if (ocpStatus == OcpStatus.OK)
                {
                    OcpNetworkConfigurationEx ocpNetworkConfigurationEx;
                    // ipAddress is read from the returned configuration before the status is
                    // tested; on failure the lookup still goes on.
                    ocpStatus = deviceManagerProxy.GetNetworkConfigurationEx(out ocpNetworkConfigurationEx);
                    ipAddress = ocpNetworkConfigurationEx.IPAddress;
                    if (ocpStatus != OcpStatus.OK)
                    {
                        OcfHostInterface.LogInfo("Could not retrieve the IP address of device {0}", hostName);
                        ocpStatus = OcpStatus.OK;   // not critical for enumeration so continue on .
                    }
                }

                if (ocpStatus == OcpStatus.OK)
                {
                    // Unlike the MAC and IP queries, a failure here means no device is returned.
                    ocpStatus = firmwareManagerProxy.GetComponentVersions(out ocpVersions);
                }

                if (ocpStatus == OcpStatus.OK)
                {
                    ocaVersions = new List<OcaVersion>();
                    foreach (OcpVersion ocpVersion in ocpVersions)
                    {
                        // The component code is carried over by its numeric value, through ushort,
                        // into OcaComponent.
                        OcaComponent ocaComponent = (OcaComponent)(ushort)ocpVersion.Component;
                        OcaVersion ocaVersion = new OcaVersion(ocpVersion.Major, ocpVersion.Minor, ocpVersion.Build, ocaComponent);
                        ocaVersions.Add(ocaVersion);
                    }
                }

                if (ocpStatus == OcpStatus.OK)
                {
                    OcfHostInterface.LogInfo("Successfully retrieved info for {0}{1}{2}:{3}", hostName, nodeName, registrationType, port);

                    // macAddressString holds the formatted serial number rather than the MAC, and
                    // the MAC-derived serialNumber fills both ID parameters.
                    physicalDevice = new PhysicalDevice(serialNumber, hostName, port, nodeName, modelID, macAddressString, openstageSerialNumber, userInventoryCode, role, ipAddress, serialNumber, registrationType, domainName, new ReadOnlyCollection<OcaVersion>(ocaVersions), FirmwareUploadConnectionStatus.Connected);
                }
                else
                {
                    OcfHostInterface.LogInfo("Failed to get items for {0}:{1} rc={2}", hostName, port, ocpStatus);
                    // On any failure, the service browser for this registration type, if the
                    // manager provides one, is asked to reconfirm the host's service; null is
                    // returned.
                    IServiceBrowser serviceBrowser = null;
                    if (m_firmwareUploadManager != null)
                    {
                        serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(registrationType, domainName) as IServiceBrowser;
                        if (serviceBrowser != null)
                        {
                            serviceBrowser.ReconfirmService(hostName, 0, domainName);
                        }
                    }
                }
            }

            return physicalDevice;
        }

        /// <summary>
        /// Establish a connection to an OCA Device.
        /// </summary>
        /// <param name="hostName">The DNS Name of the connecting device.</param>
        /// <param name="port">The port used to connect to the device.</param>
        /// <param name="bSecure">True if the connection should use TLS PSK security.</param>
        /// <param name="pskIdentity">The pskIdentity to use for TLS PSK security in this connection.</param>
        /// <param name="retries">The maximum number of connection attempts.</param>
        /// <returns>The OcaSessionID for the connected device.</returns>
        private OcaSessionID ConnectToOcaDevice(string hostName, ushort port, bool bSecure, string registrationType, string domainName, string pskIdentity, int retries)
        {
            // Returns OcaSessionID.Invalid when termination is seen or all attempts fail. Host,
            // security flag and identity stay fixed across attempts, but the port may change
            // between them.
            OcaSessionID sessionID = OcaSessionID.Invalid;
            if (!m_bTerminating)
            {
                Ocp1ServiceBrowser serviceBrowser = null;
                if (m_firmwareUploadManager != null)
                {
                    // Results that are not an Ocp1ServiceBrowser become null through the as cast.
                    serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(registrationType, domainName) as Ocp1ServiceBrowser;
                }
                // Starts at the advertised port and is replaced after a failure when the manager
                // reports a different non-zero port for the host.
                ushort serviceBrowserPort = port;
                while (OcaSessionID.Invalid == sessionID && (retries > 0 && !m_bTerminating))
                {
                    // The device name is the first DNS label, e.g. "amp-12.local." gives "amp-12",
                    // and a name without dots is used whole. The PSK identity is sent only on
                    // secure connections; otherwise an empty string is sent.
                    var connectParams = new Ocp1ConnectParameters(new OcaString(hostName), serviceBrowserPort, SocketNetworkProtocolType.TCP, serviceBrowser, new OcaString(hostName.Contains('.') ? hostName.Split('.')[0] : hostName),  // Omneo Device name
                                                                  bSecure, bSecure ? new OcaString(pskIdentity) : new OcaString(string.Empty));
                    sessionID = OcaCommandHandlerController.Instance.Connect(FirmwareUploadManagerHelpers.FWUT_OCA_NETWORK_ONO, connectParams);

                    if (OcaSessionID.Invalid == sessionID)
                    {
                        if (m_firmwareUploadManager != null)
                        {
                            // Retrieve updated port in case of devices that failover to new port after disabling secure communication
                            ushort newDevicePort = m_firmwareUploadManager.GetDevicePort(hostName);
                            // A result of 0 is treated as no known port. The log line shows the
                            // originally advertised port, not the one from the previous attempt.
                            if (0 != newDevicePort && serviceBrowserPort != newDevicePort)
                            {
                                OcfHostInterface.LogInfo("Port change detected for device {0}:{1} to port {2}.", hostName, port, newDevicePort);
                                serviceBrowserPort = newDevicePort;
                            }

                            // Retrieve updated registration type in case of devices that failover from unsecure to secure or vice versa, and secure port is stored in unsecure port
                            string deviceRegistrationType = m_firmwareUploadManager.GetDeviceRegistrationType(hostName);
                            // A changed registration type is only logged; the next attempt keeps
                            // the same registration type, security flag and identity.
                            if (!string.IsNullOrEmpty(deviceRegistrationType) && !registrationType.Equals(deviceRegistrationType, StringComparison.OrdinalIgnoreCase))
                            {
                                OcfHostInterface.LogInfo("Registration type change detected for device {0}:{1} from {2} to {3}. Continue anyway", hostName, serviceBrowserPort, registrationType, deviceRegistrationType);
                            }
                        }
                        // Every failure is logged as a warning; with three attempts there are at
                        // most two five-second waits, and none after the last attempt or once
                        // termination is requested.
                        retries--;
                        OcfHostInterface.LogWarning("Unable to connect to {0}:{1}, {2} retries left.", hostName, serviceBrowserPort, retries);
                        if (retries > 0 && !m_bTerminating)
                        {
                            Thread.Sleep(5000);
                        }
                    }
                }
            }

            return sessionID;
        }

        /// <summary>
        /// Builds a device record purely from discovery data, without a connection. The physical ID
        /// is a MAC address assembled from a fixed three-byte prefix and six hex digits taken from
        /// the host-derived name. The serial string defaults to that prefix plus the digits unless
        /// the caller supplied one.
        /// </summary>
        private static PhysicalDevice GetPhysicalDeviceInformation(string deviceName, string hostName, string ipAddress, uint modelID, ushort port, string registrationType, string domainName, string serialNumber, FirmwareUploadConnectionStatus status)
        {
            string hostSerialNumber = string.Empty;
            // Default template of prefix 00-1C-44 with a zero tail, used unchanged when the name
            // cannot be parsed.
            byte[] macAddressBytes = new byte[6] { 0, 0x1C, 0x44, 0, 0, 0 };
            string providedSerialNumber;
            if (!string.IsNullOrEmpty(hostName))
            {
                providedSerialNumber = UploadHelpers.GetDeviceNameFromHostName(hostName);
                if (!string.IsNullOrEmpty(providedSerialNumber))
                {
                    if (providedSerialNumber.Contains('-'))        // it might be a user entered id (equipment id), parse it to add up with CAP prefix
                    {
                        // Names beginning with "CAP2", in any case, switch the prefix to 00-1D-C1,
                        // but only when the name also contains a dash.
                        if (providedSerialNumber.StartsWith("CAP2", StringComparison.OrdinalIgnoreCase))
                        {
                            macAddressBytes[1] = 0x1D;
                            macAddressBytes[2] = 0xC1;
                        }

                        // Takes the text between the first and second dash.
                        hostSerialNumber = providedSerialNumber.Split('-')[1];
                        // Example: a derived name "CAP2-0A1B2C" gives "0A1B2C"; if that converts
                        // to three bytes, the MAC becomes 00-1D-C1-0A-1B-2C and the serial string
                        // "001DC10A1B2C". A part of any other length is kept as the serial string
                        // without a prefix and leaves the MAC tail zero.
                        if (6 == hostSerialNumber.Length)
                        {
                            byte[] macBytes = UploadHelpers.HexStringToByteArray(hostSerialNumber);
                            if (null != macBytes && 3 == macBytes.Length)    // most likely to be all numbers
                            {
                                for (int i = 0; i < 3; i++)
                                {
                                    macAddressBytes[i + 3] = macBytes[i];
                                }
                            }
                            // The prefix is added to the string even when the hex conversion did
                            // not yield three bytes and the MAC tail stayed zero.
                            if (providedSerialNumber.StartsWith("CAP2", StringComparison.OrdinalIgnoreCase))
                            {
                                hostSerialNumber = "001DC1" + hostSerialNumber;
                            }
                            else
                            {
                                hostSerialNumber = "001C44" + hostSerialNumber;
                            }
                        }
                    }
                }
            }
            ulong serialNumberAsUInt64 = UploadHelpers.MACAddressByteArrayToUInt64(macAddressBytes);
            // A caller-supplied serial number wins over the one derived from the host name.
            serialNumber = string.IsNullOrEmpty(serialNumber) ? hostSerialNumber : serialNumber;
            ulong openstageSerialNumber = UploadHelpers.GetLegacySerialNumberFromSerialNumber(serialNumber);
            // The serial string goes into the MAC-string slot, inventory code and role are empty,
            // no versions are given, and the MAC value fills both ID parameters.
            PhysicalDevice physicalDevice = new PhysicalDevice(serialNumberAsUInt64, hostName, port, deviceName, modelID, serialNumber,
                                            openstageSerialNumber, string.Empty, string.Empty, ipAddress, serialNumberAsUInt64, registrationType, domainName, null, status);
            return physicalDevice;
        }

        /// <summary>
        /// Retrieves the information associated with the selected device
        /// </summary>
        /// <param name="sessionID">
        /// session ID representing the connection to the selected device
        /// </param>
        /// <returns>
        /// An instance of the PhysicalDevice class containing the retrieved information
        /// </returns>
        private PhysicalDevice GetOcaDeviceInformation(OcaSessionID sessionID, string hostName, ushort port, string registrationType, string domainName, out bool bIxdalinDeviceDetected)
        {
            // Stays true unless the device reports a manufacturer code other than
            // OmneoModel.IxdalinManufacturerCode; a query failure does not clear it.
            bIxdalinDeviceDetected = true;
            PhysicalDevice physicalDevice = null;

            if (!m_bTerminating)
            {
                var deviceManagerProxy = new OcaDeviceManagerProxy(sessionID);
                var networkManagerProxy = new OcaNetworkManagerProxy(sessionID);
                var firmwareManagerProxy = new OcaFirmwareManagerProxy(sessionID);
                // Same chain as the OCP path: each query runs only while rc is OK. No failure is
                // reset to OK here, so a failed network lookup also means no device is returned.
                OcaStatus rc = OcaStatus.ProcessingFailed;

                ulong serialNumber = 0;
                uint modelID = 0;
                ulong openstageSerialNumber = 0;
                OcaString nodeName = null;
                OcaString serialNumberString = null;
                OcaString ipAddress = null;
                OcaString userInventoryCode = null;
                OcaString role = null;
                ReadOnlyCollection<OcaONo> oNos = null;
                ReadOnlyCollection<OcaVersion> ocaVersions = null;

                OcaModelGUID model;
                // Queried first: a foreign manufacturer code sets rc to a failure, so no further
                // device queries run and null is returned.
                rc = deviceManagerProxy.GetModelGUID(out model);
                if (rc == OcaStatus.OK)
                {
                    if (model.MfrCodeAsUInt32 == OmneoModel.IxdalinManufacturerCode)
                    {
                        modelID = model.ModelCodeAsUInt32;
                    }
                    else
                    {
                        rc = OcaStatus.ProcessingFailed;
                        bIxdalinDeviceDetected = false;
                        OcfHostInterface.LogWarning("Device information could not be loaded, OCA device {0} does not match the Ixdalin manufacturer ID", hostName);
                    }
                }

                OcaModelGUID cachedModel;
                // Compares the device's model GUID with the one reported by the local
                // OcaDeviceManager instance. When the local value can be read and equals the
                // device's, every remaining query is skipped and null is returned with no log
                // entry.
                OcaStatus cachedStatus = OcaDeviceManager.Instance.GetModelGUID(out cachedModel);
                if (cachedStatus != OcaStatus.OK || !cachedModel.Equals(model))
                {
                    if (rc == OcaStatus.OK)
                    {
                        rc = deviceManagerProxy.GetDeviceName(out nodeName);
                    }

                    if (rc == OcaStatus.OK)
                    {
                        // Builds openstageSerialNumber from at most the last 16 characters,
                        // lower-cased. Digits give 0 to 9 and letters give their offset from 'a'
                        // plus 10, each appended as a four-bit step, while other characters such
                        // as dashes are skipped. Example: "001C44ABCDEF" yields 0x001C44ABCDEF,
                        // and a 20-character serial is read from index 4.
                        rc = deviceManagerProxy.GetSerialNumber(out serialNumberString);
                        openstageSerialNumber = 0;
                        if (!string.IsNullOrEmpty(serialNumberString.Value))
                        {
                            int length = serialNumberString.Value.Length;
                            int startIndex = 0;
                            if (length > 16)
                            {
                                startIndex = serialNumberString.Value.Length - 16;
                                length = 16;
                            }
                            foreach (char ch in serialNumberString.Value.ToLowerInvariant().ToCharArray(startIndex, length))
                            {
                                if ('0' <= ch && ch <= '9') openstageSerialNumber = ((openstageSerialNumber << 4) | (byte)((byte)ch - (byte)'0'));
                                else if ('a' <= ch && ch <= 'z') openstageSerialNumber = ((openstageSerialNumber << 4) | (byte)((byte)(ch - 'a') + 10));
                            }
                        }
                    }

                    if (rc == OcaStatus.OK)
                    {
                        rc = deviceManagerProxy.GetUserInventoryCode(out userInventoryCode);
                    }

                    if (rc == OcaStatus.OK)
                    {
                        rc = deviceManagerProxy.GetDeviceRole(out role);
                    }

                    if (rc == OcaStatus.OK)
                    {
                        // Returns the object numbers of the device's networks, each opened below
                        // through its own proxy.
                        rc = networkManagerProxy.GetNetworks(out oNos);
                    }

                    if (rc == OcaStatus.OK)
                    {
                        // Walks the networks until the first one using OCP01, without checking the
                        // status of GetControlProtocol. The break statements leave the whole for
                        // loop, so only that first OCP01 network is examined, and a failed
                        // GetSystemInterfaces stops the device through rc. The using block
                        // disposes each network proxy even when breaking.
                        for (int i = 0; i < oNos.Count; i++)
                        using (var networkProxy = new OcaNetworkProxy(sessionID, oNos[i]))
                        {
                            OcaNetworkControlProtocol networkControlProtocol;
                            networkProxy.GetControlProtocol(out networkControlProtocol);
                            if (OcaNetworkControlProtocol.OCP01 == networkControlProtocol)
                            {
                                rc = networkProxy.GetSystemInterfaces(out var systemInterfaces);

                                if (rc != OcaStatus.OK) { break; }

                                foreach (var systemInterface in systemInterfaces)
                                {
                                    var interfaceID = Ocp1NetworkSystemInterfaceID.CreateFromBase(systemInterface);

                                    OcaUint8[] macAddressBytes = interfaceID.MacAddress.GetValue();
                                    if (6 == macAddressBytes.Length)
                                    {
                                        // Takes the first interface with a six-byte MAC and packs
                                        // it big-endian by adding each byte and shifting left
                                        // eight bits except after the last, e.g. 00 1C 44 AB CD EF
                                        // becomes 0x001C44ABCDEF; that interface's IP address is
                                        // kept with it.
                                        serialNumber = 0;
                                        for (int iterator = 0; iterator < macAddressBytes.Length; iterator++)
                                        {
                                            serialNumber += macAddressBytes[iterator];
                                            if (iterator < macAddressBytes.Length - 1)
                                            {
                                                serialNumber = serialNumber << 8;
                                            }
                                        }
                                        ipAddress = interfaceID.IpAddress;
                                        break;
                                    }
                                }
                                break;
                            }
                        }
                    }

                    if (rc == OcaStatus.OK)
                    {
                        rc = firmwareManagerProxy.GetComponentVersions(out ocaVersions);
                    }

                    if (rc == OcaStatus.OK)
                    {
                        OcfHostInterface.LogInfo("Successfully retrieved info for {0}:{1}", hostName, port);
                        // If no OCP01 network or six-byte MAC was found, serialNumber stays 0 and
                        // the IP is empty, but the device is still reported.
                        physicalDevice = new PhysicalDevice(serialNumber, hostName, port, nodeName.ToString(), modelID, serialNumberString.Value, openstageSerialNumber, userInventoryCode.ToString(), role.ToString(), null != ipAddress ? ipAddress.ToString() : string.Empty, serialNumber, registrationType, domainName, ocaVersions, FirmwareUploadConnectionStatus.Connected);
                    }
                    else if (rc != OcaStatus.NotImplemented)
                    {
                        // NotImplemented results are not logged.
                        OcfHostInterface.LogInfo("Failed to get items for {0}:{1} rc={2}", hostName, port, rc);
                    }
                }

                // The three proxies are disposed on every path past the termination check,
                // including when the model GUID check skipped all queries.
                firmwareManagerProxy.Dispose();
                networkManagerProxy.Dispose();
                deviceManagerProxy.Dispose();
            }

            return physicalDevice;
        }
        #endregion
    }
}
