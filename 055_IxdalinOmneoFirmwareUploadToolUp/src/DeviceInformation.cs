/*
 * Collects identity and firmware-version details from devices found on the network and reports
 * each one as a PhysicalDevice through the DeviceInformationReceived event. RequestDeviceInfo
 * queues a job on a managed thread pool, and that job chooses a path by registration type. OCA
 * types connect with retries, then query the device, network, firmware and serial-number-agent
 * objects. OCP types connect with retries, then query the device and firmware managers; a third
 * type builds the record from the host name without connecting at all. SendOcaUpdateProcess
 * separately opens an OCA session to send a start or end update command. Initialize must run
 * before requests are accepted, and Teardown raises a terminating flag that the connect loops and
 * query methods check, so queued and retrying work ends early.
 */
#region Using directives

using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Linq;
using System.Threading;
using Ixdalin.CAP.OCP;
using Ixdalin.CAP.OCP.Data;
using Ixdalin.CAP.OCP.IBonjourServices;
using Ixdalin.CAP.OCP.Proxies;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.Helpers;
using Ixdalin.Omneo.HostInterface.Interfaces;
using Oca.HostInterface;
using Oca.HostInterface.Interfaces;
using Oca.Occ.ControlClasses.Workers.BlockMatrix;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.BlockMatrix;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.Management;
using Oca.Occ.DataTypes.Network;
using Oca.Occ.Proxies.Agents;
using Oca.Occ.Proxies.Managers;
using Oca.Occ.Proxies.Workers.BlockMatrix;
using Oca.Ocf;
using Oca.Ocp1;

#endregion Using directives

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// Holds the thread pool and the terminating flag that every request shares; after Teardown,
    /// calling Initialize again creates a fresh pool and clears the flag, so the instance can be
    /// reused.
    /// </summary>
    public class DeviceInformation : BaseClass
    {
        /// <summary>
        /// Source of service browsers, current device ports and registration types; it may be null,
        /// and each use is guarded, so without it connections are tried with no browser and no port
        /// correction.
        /// </summary>
        private IFirmwareUploadManager m_firmwareUploadManager;
        ///<summary>
        /// Called when device information for an OCP device is received.
        ///</summary>
        public event EventHandler<PhysicalDeviceDiscoveryEventArgs> DeviceInformationReceived;
        /// <summary>
        /// Upper bound on worker threads in the pool, so at most this many device queries, each
        /// possibly sleeping between retries, run at once; further requests wait in the pool.
        /// </summary>
        private const int MAXCONNECTIONTHREADS = 50;
        /// <summary>
        /// Null before Initialize and after Teardown; RequestDeviceInfo silently drops requests
        /// while it is null.
        /// </summary>
        private ManagedThreadPool m_threadPool;
        /// <summary>
        /// Base number of connection attempts for both protocols; ConnectToOcpDevice doubles it for
        /// devices that use the default PSK identity.
        /// </summary>
        private const int MAXGETDEVICEINFORETRYCOUNT = 3;

        /// <summary>
        /// Only stores the manager; Initialize must still be called before any request is queued.
        /// </summary>
        public DeviceInformation(IFirmwareUploadManager firmwareUploadManager)
        {
            m_firmwareUploadManager = firmwareUploadManager;
        }

        /// <summary>
        /// Set by Teardown and read from pool threads; each connect loop, sleep decision and query
        /// method tests it, so a shutdown stops new attempts but does not interrupt a network call
        /// or a five-second sleep already in progress.
        /// </summary>
        private bool m_bTerminating;

        /// <summary>
        /// Clears the terminating flag before creating the pool, so requests queued right after
        /// this call are not discarded.
        /// </summary>
        public void Initialize()
        {
            m_bTerminating = false;

            // A new pool replaces any earlier reference without terminating it, so Teardown should
            // come first when re-initialising.
            m_threadPool = new ManagedThreadPool(MAXCONNECTIONTHREADS, 0);
        }

        /// <summary>
        /// Sets the flag before terminating the pool, so jobs still running see it and skip their
        /// remaining steps and retries.
        /// </summary>
        public void Teardown()
        {
            m_bTerminating = true;

            if (m_threadPool != null)
            {
                // Terminate is called before Dispose, and the field is then nulled so later
                // RequestDeviceInfo calls are ignored rather than sent to a disposed pool.
                m_threadPool.Terminate();
                m_threadPool.Dispose();

                m_threadPool = null;
            }
        }

        /// <summary>
        /// Returns at once; the result arrives later, on a pool thread, through
        /// DeviceInformationReceived, and only if a device record could be built.
        /// </summary>
        public void RequestDeviceInfo(
            string deviceSpecific, string deviceName, string hostName, string hostIPAddress,
            ushort port, string registrationType, string domainName, bool useSecureConnection,
            string pskIdentity, uint modelId, string serialNumber)
        {
            // Requests made before Initialize or during shutdown are dropped without logging or
            // any event.
            if (!m_bTerminating && m_threadPool != null)
            {
                // The argument order and boxed types here must match the unpacking in
                // GetDeviceInformation exactly: port stays a boxed ushort and modelId a boxed
                // uint, because the casts there unbox and would throw on any other type.
                m_threadPool.Execute(
                    GetDeviceInformation,
                    new object[]
                    {deviceSpecific, deviceName, hostName, hostIPAddress, port, registrationType, domainName, useSecureConnection, pskIdentity, modelId, serialNumber});
            }
        }

        /// <summary>
        /// Runs synchronously on the caller's thread, unlike RequestDeviceInfo; it returns true
        /// only when a session was opened and the device answered OK to the start or end command.
        /// </summary>
        public bool SendOcaUpdateProcess(bool isStart, string deviceSpecific, string hostName, ushort port,
                                         string registrationType, string domainName, bool useSecureConnection,
                                         string pskIdentity)
        {
            // During shutdown no connection is attempted and the call reports failure.
            if (m_bTerminating)
            {
                return false;
            }
            OcaStatus status = OcaStatus.ERROR;

            OcfHostInterface.LogInfo("[{0}] Send {1}UpdateProcess to {2} registrationType={3}",
                                     deviceSpecific, isStart ? "Start" : "End", hostName, registrationType);

            // Uses the same retry budget as device queries, so an unreachable device can block
            // this call for about ten seconds with the base count of three (two five-second
            // waits).
            OcaSessionID sessionId = ConnectToOcaDevice(deviceSpecific, hostName, port, useSecureConnection,
                                                        registrationType, domainName, pskIdentity, MAXGETDEVICEINFORETRYCOUNT);
            if (OcaSessionID.Invalid != sessionId)
            {
                // The proxy is disposed after the session is disconnected, because the disconnect
                // sits inside the using block.
                using (var firmware = new OcaFirmwareManagerProxy(sessionId))
                {
                    if (isStart)
                    {
                        status = firmware.StartUpdateProcess();
                    }
                    else
                    {
                        status = firmware.EndUpdateProcess();
                    }

                    // The session is closed right after the single command, so every call opens
                    // its own connection.
                    OcaCommandHandlerController.Instance.Disconnect(sessionId);

                }
            }

            // A failed connection leaves status at ERROR, so an unreachable device and a rejected
            // command both give false.
            return status == OcaStatus.OK;
        }

        /// <summary>
        /// Get device information for ocp or oca registration types
        /// </summary>
        private void GetDeviceInformation(object[] info)
        {
            // A job queued before Teardown may start after it; this check stops it before any
            // connection.
            if (m_bTerminating)
                return;

            string deviceSpecific = info[0] as string;
            string deviceName = info[1] as string;
            string hostName = info[2] as string;
            string ipAddress = info[3] as string;
            // Direct unboxing casts, unlike the as casts above: a missing or differently typed
            // element throws here instead of giving null.
            ushort port = (ushort) info[4];
            string registrationType = info[5] as string;
            string domainName = info[6] as string;
            bool useSecureConnection = (bool) info[7];
            string pskIdentity = info[8] as string;
            uint modelID = (uint) info[9];
            string serialNumber = info[10] as string;

            bool bIxdalinDeviceDetected = true;

            PhysicalDevice device = null;

            // Registration types are compared case-insensitively; an OCA match wins over the OCP
            // checks below.
            if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(registrationType, StringComparison.OrdinalIgnoreCase) ||
                FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(registrationType, StringComparison.OrdinalIgnoreCase))
            {
                OcfHostInterface.LogInfo("[{0}] Get OCA device information for {1} {2} on {3} {4}",
                                         deviceSpecific, hostName, registrationType, ipAddress, port);

                // The session is used only for this query and closed right after, whether or not a
                // device record was built.
                OcaSessionID sessionId = ConnectToOcaDevice(deviceSpecific, hostName, port, useSecureConnection,
                                                            registrationType, domainName, pskIdentity, MAXGETDEVICEINFORETRYCOUNT);
                if (OcaSessionID.Invalid != sessionId)
                {
                    // Returns null when the model GUID belongs to another manufacturer or to one
                    // of the excluded tool models, when a required query fails, or during
                    // shutdown.
                    device = GetOcaDeviceInformation(sessionId, deviceSpecific, hostName, port, registrationType, domainName, out bIxdalinDeviceDetected);

                    OcaCommandHandlerController.Instance.Disconnect(sessionId);
                }
            }
            else if ("_ocp._tcp.".Equals(registrationType, StringComparison.OrdinalIgnoreCase) || "_ocp-updt._tcp.".Equals(registrationType, StringComparison.OrdinalIgnoreCase))
            {
                // Both OCP registration types share one query path and differ only in the type
                // stored in the device record.
                OcfHostInterface.LogInfo("[{0}] Get OCP device information for {1} {2} on {3} {4}",
                                         deviceSpecific, hostName, registrationType, ipAddress, port);

                // The connect method adjusts the port itself; the port passed here is still the
                // discovered one.
                SessionID sessionID = ConnectToOcpDevice(deviceSpecific, hostName, port, useSecureConnection,
                                                         registrationType, domainName, pskIdentity, MAXGETDEVICEINFORETRYCOUNT);
                // The port change below affects only the port recorded in the device record, not
                // the session already opened.
                if (SessionID.INVALID != sessionID)
                {
                    //Since IMX we have the SecurePort connection point as the first discovered _ocp or _ocp-updt -> Port 9470..71 reserved
                    if (useSecureConnection)
                    {
                        // Taken together, this condition is true whenever the port is not the
                        // secure connection port; for example a discovered port of 9000 is
                        // recorded as 9001, while the secure port itself stays unchanged.
                        if (OcpConstants.INSECURE_CONNECTION_PORT == port || OcpConstants.SECURE_CONNECTION_PORT != port)
                        {
                            port++;     // Since IMX we have the SecurePort connection point as the first discovered _ocp or _ocp-updt -> Port 9470..71 reserved
                        }
                        
                    }

                    // A null result means one of the required OCP queries failed; the device's
                    // service has then already been asked to be reconfirmed.
                    device = GetOcpDeviceInformation(sessionID, deviceSpecific, hostName, port, registrationType, domainName);

                    // The OCP session is closed even when no device record was built.
                    OcpCommandHandlerController.Instance.Disconnect(sessionID);

                    OcfHostInterface.LogInfo("[{0}] Disconnect OCP device {1} {2} on {3} {4}",
                                             deviceSpecific, hostName, registrationType, ipAddress, port);
                }
            }
            else if ("_dante-safe._udp.".Equals(registrationType, StringComparison.OrdinalIgnoreCase))
            {
                // No network access happens on this path; the record is derived from the host name
                // and the discovery data, and its status is set to ExternalUploadStarted.
                device = GetPhysicalDeviceInformation(deviceSpecific, deviceName, hostName, ipAddress, modelID, port,
                                                      registrationType, domainName, serialNumber,
                                                      FirmwareUploadConnectionStatus.ExternalUploadStarted);
            }
            else
            {
                // Unrecognised types leave device null, so nothing is reported for them.
                OcfHostInterface.LogWarning("[{0}] Unknown or unexpected registration type {1}", deviceSpecific, registrationType);
            }

            // Failures on every path only produce log lines; listeners hear about successful
            // lookups only.
            if (device != null)
            {
                if (DeviceInformationReceived != null)
                {
                    // Raised on the pool thread that ran the query, so handlers must marshal to a
                    // UI thread themselves and may run concurrently with each other.
                    DeviceInformationReceived(this, new PhysicalDeviceDiscoveryEventArgs(true, device));
                }
            }
        }

        /// <summary>
        /// Returns SessionID.INVALID when every attempt fails or shutdown begins; the caller owns
        /// any valid session and must disconnect it.
        /// </summary>
        private SessionID ConnectToOcpDevice(string deviceSpecific, string hostName, ushort port,
                                             bool bSecure, string registrationType, string domainName,
                                             string pskIdentity, int retries)
        {
            SessionID sessionID = SessionID.INVALID;

            if (!m_bTerminating)
            {
                // Doubling gives each PSK identity its own attempt within a retry: with a base of
                // 3 this yields 6 attempts, alternating between the given identity (even counts)
                // and "CAP-PSK" (odd counts).
                if (pskIdentity.Equals(OmneoHostInterface.DefaultPskIdentity, StringComparison.OrdinalIgnoreCase))
                {
                    //
                    // This is a non-secure device, so try a couple extra times
                    // because these devices just seem to take longer to respond
                    // and we try both PSK identity options
                    //
                    retries *= 2;
                }

                IServiceBrowser serviceBrowser = null;

                // The browser is resolved once, before the loop, for the given registration type
                // and domain.
                if (m_firmwareUploadManager != null)
                {
                    serviceBrowser =
                        m_firmwareUploadManager.GetServiceBrowser(registrationType, domainName) as IServiceBrowser;
                }

                // Ends on success, on an exhausted budget or on shutdown; a budget of zero or less
                // makes no attempt at all.
                while (SessionID.INVALID == sessionID && retries > 0 && !m_bTerminating)
                {
                    ushort connectPort ;
                    // For the two well-known OCP ports the connect port is chosen by the security
                    // flag alone, so a secure request to the insecure port goes to the secure port
                    // and the reverse also holds.
                    if (OcpConstants.INSECURE_CONNECTION_PORT == port || OcpConstants.SECURE_CONNECTION_PORT == port)
                    {
                        connectPort = bSecure ? OcpConstants.SECURE_CONNECTION_PORT : OcpConstants.INSECURE_CONNECTION_PORT;
                    }
                    else
                    {
                        // Any other discovered port is treated as the insecure one of a pair; for
                        // example port 9000 with bSecure connects to 9001, and without it to 9000.
                        connectPort = bSecure ? (ushort)(port + 1) : port;
                    }


                    // With the default identity the odd retry counts use "CAP-PSK" instead; the
                    // browser argument is chosen by retries == 0.
                    sessionID = OcpCommandHandlerController.Instance.Connect(hostName, connectPort, bSecure, 
                        pskIdentity.Equals(OmneoHostInterface.DefaultPskIdentity, StringComparison.OrdinalIgnoreCase) &&
                        retries % 2 == 1 ? "CAP-PSK" : pskIdentity, retries == 0 ? serviceBrowser : null);
                    // The counter is decremented only after a failure, so the parity used for the
                    // next PSK choice flips on every failed attempt.
                    if (SessionID.INVALID == sessionID)
                    {
                        retries--;

                        // Only the final failure is logged as a warning; earlier ones go to the
                        // info log.
                        if (0 == retries)
                        {
                            OcfHostInterface.LogWarning("[{0}] Unable to connect to {1}, {2} retries left.",
                                                        deviceSpecific, hostName, retries);
                        }
                        else
                        {
                            OcfHostInterface.LogInfo("[{0}] Unable to connect to {1}, {2} retries left.",
                                                     deviceSpecific, hostName, retries);
                        }

                        // No pause follows the last attempt or a shutdown, so the method returns
                        // immediately in those cases.
                        if (retries > 0 && !m_bTerminating)
                        {
                            // After a failure with the default identity, an odd remaining count
                            // means the "CAP-PSK" attempt comes next with no pause; with 6
                            // attempts the pairs are 6/5, 4/3 and 2/1, and waits occur only
                            // between pairs. The identity test here is exact string equality.
                            if (OmneoHostInterface.DefaultPskIdentity == pskIdentity && retries % 2 == 1)
                            {
                                continue;
                            }

                            // Blocks the pool thread; shutdown is noticed only once the wait ends
                            // and the loop condition is tested again.
                            Thread.Sleep(5000);
                        }
                    }
                }
            }

            return sessionID;
        }

        /// <summary>
        /// Returns null when any required query fails; MAC address and IP address lookup failures
        /// are tolerated, and only those two.
        /// </summary>
        private PhysicalDevice GetOcpDeviceInformation(SessionID sessionID, string deviceSpecific, string hostName,
                                                       ushort port, string registrationType, string domainName)
        {
            PhysicalDevice device = null;

            // Guards against shutdown and an invalid session; in either case no proxy is created
            // and null is returned.
            if (!m_bTerminating && (SessionID.INVALID) != sessionID)
            {
                // The proxies are created with a false flag and the caller disconnects the session
                // itself after this method returns.
                using (var deviceManager = new OcpDeviceManagerProxy(sessionID, false))
                using (var firmware = new OcpFirmwareManagerProxy(sessionID, false))
                {
                    // Each later query runs only while status is still OK, so the first failure
                    // skips the rest and lands in the failure branch below.
                    OcpStatus status = OcpStatus.ERROR;

                    uint deviceModelID = 0;
                    ulong serialNumber = 0;
                    ulong macAddress = 0;
                    string deviceName = null;
                    string inventoryCode = null;
                    string role = null;
                    string ipAddress = null;
                    string oSerialNumber = string.Empty;

                    ReadOnlyCollection<OcpVersion> ocpVersions = null;
                    List<OcaVersion> versionList = null;

                    // Get serial number from device
                    status = deviceManager.GetSerialNumber(out serialNumber);
                    // Sixteen upper-case hex digits, zero-padded and culture-independent; for
                    // example 0x1A2B becomes "0000000000001A2B". On failure the string stays
                    // empty.
                    if (status == OcpStatus.OK)
                    {
                        oSerialNumber = string.Format(CultureInfo.InvariantCulture, "{0:X16}", serialNumber);
                    }

                    // Get device name from host
                    if (status == OcpStatus.OK)
                    {
                        status = deviceManager.GetNodeName(out deviceName);
                    }

                    // Get user inventory code from device
                    if (status == OcpStatus.OK)
                    {
                        status = deviceManager.GetUserInventoryCode(out inventoryCode);
                    }

                    // Get role from device
                    if (status == OcpStatus.OK)
                    {
                        status = deviceManager.GetRole(out role);
                    }

                    // Get model ID from device
                    if (status == OcpStatus.OK)
                    {
                        status = deviceManager.GetModelID(out deviceModelID);
                    }

                    // The MAC address is converted even when the call fails, using whatever value
                    // the out parameter holds.
                    if (status == OcpStatus.OK)
                    {
                        var physicalAddress = System.Net.NetworkInformation.PhysicalAddress.None;

                        status = deviceManager.GetMACAddress(out physicalAddress);
                        // The six address bytes are packed into the low 48 bits of a ulong by the
                        // helper.
                        macAddress = UploadHelpers.MACAddressByteArrayToUInt64(physicalAddress.GetAddressBytes());
                        if (status != OcpStatus.OK)
                        {
                            OcfHostInterface.LogInfo("[{0}] DeviceInformation: Could not retrieve the MAC address of device {1}",
                                                deviceSpecific, hostName);

                            // ignore for legacy devices (IMX01 and blaze)
                            status = OcpStatus.OK;
                        }
                    }

                    // A failed network-configuration query is only logged; the IP address read
                    // from it is kept as returned.
                    if (status == OcpStatus.OK)
                    {
                        OcpNetworkConfigurationEx networkConfigurationEx;
                        status = deviceManager.GetNetworkConfigurationEx(out networkConfigurationEx);

                        ipAddress = networkConfigurationEx.IPAddress;
                        if (status != OcpStatus.OK)
                        {
                            OcfHostInterface.LogInfo(
                                                "Could not retrieve the IP address of device {0}", hostName);

                            // Resetting status keeps the optional IP lookup from aborting the
                            // record.
                            status = OcpStatus.OK;
                        }
                    }

                    // Component versions are required; a failure here means no device record.
                    if (status == OcpStatus.OK)
                    {
                        status = firmware.GetComponentVersions(out ocpVersions);
                    }

                    if (status == OcpStatus.OK)
                    {
                        versionList = new List<OcaVersion>();

                        // Each OCP version becomes an OcaVersion with the same major, minor and
                        // build numbers, so both protocols report versions in one type.
                        foreach (OcpVersion ocpVersion in ocpVersions)
                        {
                            // The OCP component number is reused as an OcaComponent value by a
                            // plain cast, which assumes the two numberings agree.
                            var component = (OcaComponent)ocpVersion.Component;
                            OcaVersion version = new OcaVersion(
                                ocpVersion.Major,
                                ocpVersion.Minor,
                                ocpVersion.Build,
                                component);
                            versionList.Add(version);
                        }
                    }

                    // Reached only when every required query succeeded.
                    if (status == OcpStatus.OK)
                    {
                        OcfHostInterface.LogInfo("Successfully retrieved info for {0}{1}{2}:{3}", hostName, deviceName, registrationType, port);

                        // The MAC value fills both MAC slots, the numeric serial is passed next to
                        // its hex string, and the OCP path reports no revision ID or second serial
                        // string.
                        device = new PhysicalDevice(
                            macAddress,
                            deviceSpecific,
                            hostName,
                            port,
                            deviceName,
                            deviceModelID,
                            oSerialNumber,
                            string.Empty,
                            serialNumber,
                            inventoryCode,
                            role,
                            ipAddress,
                            macAddress,
                            registrationType,
                            domainName,
                            new ReadOnlyCollection<OcaVersion>(versionList),
                            string.Empty,
                            FirmwareUploadConnectionStatus.Idle);
                    }
                    else
                    {
                        // A failed query on an open session is treated as stale discovery data, so
                        // the service entry is asked to be reconfirmed.
                        OcfHostInterface.LogInfo("Failed to get items for {0}:{1} rc={2}", hostName, port, status);
                        IServiceBrowser serviceBrowser = null;

                        if (m_firmwareUploadManager != null)
                        {
                            serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(registrationType, domainName) as IServiceBrowser;

                            if (serviceBrowser != null)
                            {
                                // Reconfirmation works on the service's host name and domain.
                                serviceBrowser.ReconfirmService(hostName, 0, domainName);
                            }
                        }
                    }
                }
            }

            return device;
        }


        /// <summary>
        /// Returns OcaSessionID.Invalid when every attempt fails or shutdown begins; the caller
        /// must disconnect any valid session it receives.
        /// </summary>
        private OcaSessionID ConnectToOcaDevice(string deviceSpecific, string hostName, ushort port,
                                                bool bSecure, string registrationType,
                                                string domainName, string pskIdentity, int retries)
        {
            OcaSessionID sessionID = OcaSessionID.Invalid;

            if (!m_bTerminating)
            {
                // Resolved once; the as cast gives null when the manager returns another browser
                // type, and the connection is then made without a browser.
                Ocp1ServiceBrowser serviceBrowser = null;

                if (m_firmwareUploadManager != null)
                {
                    serviceBrowser =
                        m_firmwareUploadManager.GetServiceBrowser(registrationType, domainName) as
                            Ocp1ServiceBrowser;
                }

                // Starts at the discovered port, but can be replaced between attempts by the port
                // the manager reports.
                ushort connectPort = port;

                // A non-positive retry count makes no attempt; with the base count of 3 there are
                // at most three attempts and two five-second waits.
                while (OcaSessionID.Invalid == sessionID && retries > 0 && !m_bTerminating)
                {
                    // The device name passed is the first label of the host name, e.g.
                    // "unit7.local" becomes "unit7"; the PSK identity is sent only for secure
                    // connections, and an empty string otherwise.
                    OcaConnectParameters ocaConnectParameters = new Ocp1ConnectParameters(
                        new OcaString(hostName),
                        connectPort,
                        SocketNetworkProtocolType.TCP,
                        serviceBrowser,
                        hostName.Contains('.') ? new OcaString(hostName.Split('.')[0]) : new OcaString(hostName),
                        bSecure,
                        bSecure ? new OcaString(pskIdentity) : new OcaString(string.Empty));

                    // All sessions go through one fixed network object number from the helper
                    // class.
                    sessionID = OcaCommandHandlerController.Instance.Connect(
                        FirmwareUploadManagerHelpers.FWUT_OCA_NETWORK_ONO,
                        ocaConnectParameters);

                    // Before the next attempt, the manager's current view of the device is
                    // consulted, since discovery may have updated it since the request was queued.
                    if (OcaSessionID.Invalid == sessionID)
                    {
                        if (m_firmwareUploadManager != null)
                        {
                            // Firmware should provide the correct port by now
                            ushort devicePort = m_firmwareUploadManager.GetDevicePort(hostName);

                            // Zero means the manager does not know the port; otherwise a different
                            // port replaces connectPort for every following attempt.
                            if (devicePort != 0 && connectPort != devicePort)
                            {
                                OcfHostInterface.LogInfo(
                                    "[{0}] Port change detected for device {1}:{2} to port {3}.",
                                    deviceSpecific, hostName, port, devicePort);

                                connectPort = devicePort;
                            }

                            // Firmware should provide the correct registration type by now
                            string deviceRegistrationType = m_firmwareUploadManager.GetDeviceRegistrationType(hostName);

                            // A differing registration type is only logged; the browser and
                            // parameters from the original type stay in use.
                            if (!string.IsNullOrEmpty(deviceRegistrationType) && !registrationType.Equals(deviceRegistrationType, StringComparison.OrdinalIgnoreCase))
                            {
                                OcfHostInterface.LogInfo(
                                    "[{0}] Registration type change detected for device {1}:{2} from {3} to {4}. Continue anyway",
                                    deviceSpecific, hostName, connectPort, registrationType, deviceRegistrationType);
                            }
                        }

                        // The warning carries the remaining count; it reaches zero on the last
                        // failure, and the loop then ends.
                        retries--;
                        OcfHostInterface.LogWarning(
                            "[{0}] Unable to connect to {1}:{2}, {3} retries left.",
                            deviceSpecific, hostName, connectPort, retries);
                        // No wait after the final failure or once shutdown begins.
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
        /// Builds a record without contacting the device: the MAC address and serial number are
        /// derived from the host name, and a serial number given by the caller takes priority.
        /// </summary>
        private static PhysicalDevice GetPhysicalDeviceInformation(string deviceSpecific, string deviceName,
                                                                   string hostName, string ipAddress,
                                                                   uint modelID, ushort port, string registrationType,
                                                                   string domainName, string serialNumber,
                                                                   FirmwareUploadConnectionStatus status)
        {
            string deviceSerialNumber = string.Empty;
            // Default first three MAC bytes; the last three are filled from the host name when it
            // contains a six-character hex segment, otherwise they stay zero.
            byte[] macAddress = new byte[] { 0x00, 0x1C, 0x44, 0x00, 0x00, 0x00 };

            // With a null or empty host name the MAC keeps its zero tail and the derived serial
            // stays empty.
            if (!string.IsNullOrEmpty(hostName))
            {
                // The name is checked for a dash because the serial part is taken as the text
                // between the first and second dash.
                string serviceName = UploadHelpers.GetDeviceNameFromHostName(hostName);

                if (!string.IsNullOrEmpty(serviceName) && serviceName.Contains('-'))
                {
                    // Names starting with "CAP2", in any case, use the other three-byte MAC
                    // prefix, both in the address and in the serial-number prefix below.
                    if (serviceName.StartsWith("CAP2", StringComparison.OrdinalIgnoreCase))
                    {
                        macAddress = new byte[] { 0x00, 0x1D, 0xC1, 0x00, 0x00, 0x00 };
                    }

                    // For example "ABC-1A2B3C" gives "1A2B3C", and "A-B-C" gives "B".
                    deviceSerialNumber = serviceName.Split('-')[1];

                    // Now we have the final 6 hex chars of the mac address, now make the final mac address ...
                    if (deviceSerialNumber.Length == 6)
                    {
                        // With "1A2B3C" the helper should give bytes 0x1A, 0x2B, 0x3C, which
                        // become the last three MAC bytes; any other result leaves the tail at
                        // zero.
                        byte[] macSuffix = UploadHelpers.HexStringToByteArray(deviceSerialNumber);
                        // A null result or wrong length leaves the tail at zero, but the serial
                        // string is still prefixed below.
                        if ((macSuffix != null) && (macSuffix.Length == 3))
                        {
                            for (int i = 0; i < 3; i++)
                            {
                                macAddress[i + 3] = macSuffix[i];
                            }
                        }

                        // The prefix spells the same three leading MAC bytes as hex, so "1A2B3C"
                        // becomes "001C441A2B3C", or "001DC11A2B3C" for a CAP2 name.
                        if (serviceName.StartsWith("CAP2", StringComparison.OrdinalIgnoreCase))
                        {
                            deviceSerialNumber = "001DC1" + deviceSerialNumber;
                        }
                        else
                        {
                            deviceSerialNumber = "001C44" + deviceSerialNumber;
                        }
                    }
                }
            }

            // The six bytes are packed into a ulong used for both MAC fields of the record.
            ulong macAddressUInt64 = UploadHelpers.MACAddressByteArrayToUInt64(macAddress);

            // A non-empty serial number from discovery wins over the one derived from the host
            // name.
            serialNumber = string.IsNullOrEmpty(serialNumber) ? deviceSerialNumber : serialNumber;
            // The numeric serial is derived by the helper from whichever string won.
            ulong serialNumberUInt64 = UploadHelpers.GetLegacySerialNumberFromSerialNumber(serialNumber);

            // No version list, inventory code, role or revision is available on this path, so
            // those are null or empty.
            return new PhysicalDevice(macAddressUInt64, deviceSpecific, hostName, port, deviceName, modelID,
                                      serialNumber, string.Empty, serialNumberUInt64, string.Empty, string.Empty,
                                      ipAddress, macAddressUInt64,
                                      registrationType, domainName, null, string.Empty, status);
        }

        /// <summary>
        /// Returns null on shutdown, when the device is not from the expected manufacturer, when
        /// the model GUID is one of the excluded tool models, or when a required query fails; the
        /// out flag is false only for a manufacturer mismatch.
        /// </summary>
        private PhysicalDevice GetOcaDeviceInformation(OcaSessionID sessionID, string deviceSpecific, string hostName,
                                                       ushort port, string registrationType, string domainName,
                                                       out bool bIxdalinDeviceDetected)
        {
            // Defaults to true so that the caller sees a positive result on every path except the
            // manufacturer check.
            bIxdalinDeviceDetected = true;
            PhysicalDevice device = null;

            if (!m_bTerminating)
            {
                // All three proxies share the caller's session and are disposed before the caller
                // disconnects it.
                using (var deviceManager = new OcaDeviceManagerProxy(sessionID))
                using (var networkManager = new OcaNetworkManagerProxy(sessionID))
                using (var firmware = new OcaFirmwareManagerProxy(sessionID))
                {
                    // As on the OCP path, each query runs only while status is OK, so the first
                    // failure skips every later one.
                    OcaStatus status = OcaStatus.ERROR;

                    ulong macAddress = 0;
                    uint deviceModelID = 0;
                    ulong deviceSerialNumber = 0;
                    OcaString deviceName = null;
                    OcaString deviceSerialNumberString = null;
                    OcaString oSerialNumber = new OcaString(string.Empty);
                    OcaString inventoryCode = null;
                    OcaString role = null;
                    OcaString ipAddress = null;
                    ReadOnlyCollection<OcaONo> networks = null;

                    ReadOnlyCollection<OcaVersion> ocaVersions = null;
                    OcaString revisionID = null;

                    // Get the model GUID to see if we were able to connect to a Ixdalin Interface
                    OcaModelGUID modelGUID;
                    // The GUID decides both the model ID and whether the device is queried at all.
                    status = deviceManager.GetModelGUID(out modelGUID);
                    if (status == OcaStatus.OK)
                    {
                        // A manufacturer code that does not match sets status to ERROR, so every
                        // later query is skipped and no device is reported; the out flag tells the
                        // caller the device is not a Ixdalin one.
                        if (modelGUID.MfrCodeAsUInt32 == OmneoModel.IxdalinManufacturerCode)
                        {
                            deviceModelID = modelGUID.ModelCodeAsUInt32;
                        }
                        else
                        {
                            status = OcaStatus.ERROR;
                            bIxdalinDeviceDetected = false;

                            OcfHostInterface.LogWarning(
                                    "[{0}] Device information could not be loaded, OCA device {1} does not match the Ixdalin manufacturer ID",
                                    deviceSpecific, hostName);
                        }
                    }

                    // if the GUID does not match the GUID of the Tool or any browser we can not login or upload firmware to it
                    if (!OmneoModel.CreateIxdalinModelGUID(OmneoModel.FirmwareUploadToolModelId).Equals(modelGUID) &&
                        !OmneoModel.CreateIxdalinModelGUID(OmneoModel.OmneoBrowserModelId).Equals(modelGUID) &&
                        !OmneoModel.CreateIxdalinModelGUID(OmneoModel.DocentToolModelId).Equals(modelGUID))
                    {
                        // Get device name from OCP host
                        if (status == OcaStatus.OK)
                        {
                            // Later steps call ToString on deviceName, inventoryCode and role, so
                            // they rely on these queries setting their outputs when they report
                            // OK.
                            status = deviceManager.GetDeviceName(out deviceName);
                        }
                        
                        // Get serial number from OCP host
                        if (status == OcaStatus.OK)
                        {
                            // The string form is kept as reported; the ulong built below is a
                            // second, numeric form of it.
                            status = deviceManager.GetSerialNumber(out deviceSerialNumberString);

                            // Reset so an empty serial string yields zero.
                            deviceSerialNumber = 0;

                            // Keeps only the last 16 characters, since 16 hex digits fill 64 bits;
                            // a 20-character serial drops its first 4.
                            if (!string.IsNullOrEmpty(deviceSerialNumberString.Value))
                            {
                                // Make to format legacy serial number
                                int numChars = deviceSerialNumberString.Value.Length;
                                int startIndex = 0;
                                if (numChars > 16)
                                {
                                    startIndex = deviceSerialNumberString.Value.Length - 16;
                                    numChars = 16;
                                }

                                // Characters are lower-cased and read left to right; anything that
                                // is not 0-9 or a-z, such as a dash, is skipped and does not shift
                                // the value.
                                foreach (char serialNumberDigit in deviceSerialNumberString.Value.ToLowerInvariant().ToCharArray(startIndex, numChars))
                                {
                                    // convert serial number string in chars to a UInt64. assume 64bit (16characters)
                                    if ('0' <= serialNumberDigit && serialNumberDigit <= '9') //x30-x39 (0-9)
                                    {
                                        // Each digit adds 4 bits: "00-1a" is read as 0, 0, 1, a
                                        // and gives 0x1A.
                                        deviceSerialNumber = (deviceSerialNumber << 4) | (byte) (serialNumberDigit - '0');
                                    }
                                    else if ('a' <= serialNumberDigit && serialNumberDigit <= 'z') //x61-x7a (a-z)
                                    {
                                        // Letters count from 10 upward, so 'a' to 'f' give the
                                        // usual hex digits 10 to 15.
                                        deviceSerialNumber = (deviceSerialNumber << 4) | (byte) ((byte) (serialNumberDigit - 'a') + 10);
                                    }
                                }
                            }
                        }

                        // Get user inventory code from OCP host
                        if (status == OcaStatus.OK)
                        {
                            status = deviceManager.GetUserInventoryCode(out inventoryCode);
                        }

                        // Get role from OCP host
                        if (status == OcaStatus.OK)
                        {
                            status = deviceManager.GetDeviceRole(out role);
                        }

                        // Get the list of networks
                        if (status == OcaStatus.OK)
                        {
                            // Network objects are needed to find the control interface that
                            // carries the MAC and IP address.
                            status = networkManager.GetNetworks(out networks);
                        }

                        if (status == OcaStatus.OK)
                        {
                            // Only the first network using OCP1 is examined; the break below
                            // leaves the loop after it even when it gives no MAC address.
                            foreach (OcaONo ocaONo in networks)
                            {
                                using (var network = new OcaNetworkProxy(sessionID, ocaONo))
                                {
                                    OcaNetworkControlProtocol controlProtocol;
                                    // The status of this call is not checked; only the returned
                                    // protocol value decides whether the network is used.
                                    network.GetControlProtocol(out controlProtocol);
                                    if (controlProtocol == OcaNetworkControlProtocol.OCP1)
                                    {
                                        ReadOnlyCollection<OcaNetworkSystemInterfaceID> systemInterfaces;
                                        status = network.GetSystemInterfaces(out systemInterfaces);

                                        if (status == OcaStatus.OK)
                                        {
                                            foreach (OcaNetworkSystemInterfaceID networkInterfaceID in systemInterfaces)
                                            {
                                                // The generic interface ID is converted to the OCP1
                                                // form to reach its MAC and IP fields.
                                                Ocp1NetworkSystemInterfaceID ocp1NetworkInterfaceID = Ocp1NetworkSystemInterfaceID.CreateFromBase(networkInterfaceID);

                                                OcaUint8[] oMacAddress = ocp1NetworkInterfaceID.MacAddress.GetValue();
                                                // Interfaces whose MAC is not six bytes are skipped;
                                                // if none match, the MAC stays 0 and the IP stays
                                                // null.
                                                if (oMacAddress.Length == 6)
                                                {
                                                    macAddress = 0;

                                                    // Bytes are packed most significant first, shifting
                                                    // after each byte but the last: 00-11-22-33-44-55
                                                    // gives 0x001122334455.
                                                    for (int i = 0; i < oMacAddress.Length; i++)
                                                    {
                                                        // this works for only 6 byte mac addresses
                                                        macAddress += (byte) oMacAddress[i];
                                                        if (i < oMacAddress.Length - 1)
                                                        {
                                                            macAddress <<= 8;
                                                        }
                                                    }

                                                    // The IP address comes from the same interface as
                                                    // the MAC, and the first matching interface ends the
                                                    // search.
                                                    ipAddress = ocp1NetworkInterfaceID.IpAddress;
                                                    break;
                                                }
                                            }
                                        }
                                        // Leaves the network loop after the first OCP1 network,
                                        // whether or not an interface matched.
                                        break;
                                    }
                                }
                            }
                        }

                        // Get version info from device
                        if (status == OcaStatus.OK)
                        {
                            // Component versions are required; a failure here means no device
                            // record.
                            status = firmware.GetComponentVersions(out ocaVersions);
                        }

                        if (status == OcaStatus.OK)
                        {
                            // The revision ID is optional: a failed call or a null value becomes
                            // an empty string and does not change status.
                            OcaStatus status2 = deviceManager.GetDeviceRevisionID(out revisionID);
                            if (status2 != OcaStatus.OK || revisionID == null)
                            {
                                revisionID = new OcaString(String.Empty);
                            }
                        }

                        if (status == OcaStatus.OK)
                        {
                            //find the serial number agent
                            OcaONo serialNoAgent = OcaONo.Invalid;
                            // The search starts at the root block, so agents at any depth can be
                            // found.
                            using (var blockRootManager = new OcaBlockProxy(sessionID, OcaBlock.RootBlockObjectNumber))
                            {
                                ReadOnlyCollection<OcaBlockMember> blockMembersRecursive;
                                // The recursive member list is preferred; if the device rejects
                                // it, the block tree is walked with GetMembers instead.
                                OcaStatus membersStatus = blockRootManager.GetMembersRecursive(out blockMembersRecursive);
                                if (membersStatus == OcaStatus.OK)
                                {
                                    // There is no break here, so when several members match, the
                                    // last one in the list is used.
                                    foreach (OcaBlockMember member in blockMembersRecursive)
                                    {
                                        // StartsWith on the class ID also matches classes derived
                                        // from the serial-number agent class.
                                        if (member.MemberObjectIdentification.ClassIdentification.ClassID.StartsWith(OmneoSerialNumberAgent.ClassID))
                                        {
                                            serialNoAgent = member.MemberObjectIdentification.ONo;
                                        }
                                    }

                                }
                                else
                                {
                                    // Fallback walk: the root's direct members are searched
                                    // depth-first by FindSerialNumberAgentRecursive.
                                    ReadOnlyCollection<OcaObjectIdentification> members;
                                    OcaStatus status1 = blockRootManager.GetMembers(out members);
                                    if (status1 == OcaStatus.OK)
                                    {
                                        // A failure of this call too leaves the agent invalid, and
                                        // the second serial number then stays empty.
                                        serialNoAgent = FindSerialNumberAgentRecursive(members, blockRootManager.SessionID);
                                    }
                                }
                            }
                            // The agent is optional; when it is missing or its query fails, the
                            // second serial number stays empty and the record is still built.
                            if (serialNoAgent != OcaONo.Invalid)
                            {
                                using (var serialNumberAgent = new OmneoSerialNumberAgentProxy(sessionID, serialNoAgent))
                                {
                                    // A failed query resets the value, because the out parameter
                                    // may have replaced the empty default.
                                    if (serialNumberAgent.GetSerialNumber(out oSerialNumber) != OcaStatus.OK)
                                    {
                                        oSerialNumber = new OcaString(string.Empty);
                                    }
                                }
                            }
                            OcfHostInterface.LogInfo("[{0}] Successfully retrieved info for {1}:{2}", deviceSpecific, hostName, port);

                            // The reported serial string and the agent's serial string are stored
                            // separately, next to the numeric serial derived above.
                            device = new PhysicalDevice(
                                macAddress,
                                deviceSpecific,
                                hostName,
                                port,
                                deviceName.ToString(),
                                deviceModelID,
                                deviceSerialNumberString.Value,
                                oSerialNumber.Value,
                                deviceSerialNumber,
                                inventoryCode.ToString(),
                                role.ToString(),
                                ipAddress != null ? ipAddress.ToString() : string.Empty,
                                macAddress,
                                registrationType,
                                domainName,
                                ocaVersions,
                                revisionID.Value,
                                FirmwareUploadConnectionStatus.Idle);
                        }
                        else
                        {
                            // Lost connections are not logged here, which keeps logs quiet when a
                            // device drops off mid-query.
                            if (OcaStatus.LOST_CONNECTION != status)
                            {
                                OcfHostInterface.LogInfo("[{0}] Failed to get items for {1}:{2} rc={3}", deviceSpecific, hostName, port, status);
                            }
                        }
                    }
                }
            }

            return device;
        }
        /// <summary>
        /// The serial number agent might be anywhere in the tree of blocks
        /// </summary>
        /// <param name="newObjects">A list of everything in this block level.</param>
        /// <param name="sessionId">The Session Id to  give us access to the device.</param>
        private OcaONo FindSerialNumberAgentRecursive(ReadOnlyCollection<OcaObjectIdentification> newObjects, OcaSessionID sessionId)
        {
            // Stays Invalid when no agent exists in this level or below it.
            OcaONo foundSerialAgent = OcaONo.Invalid;

            // Depth-first in member order, so the first agent found in that order wins, unlike the
            // recursive-list path, which keeps the last match.
            foreach (OcaObjectIdentification ocaObjectIdentification in newObjects)
            {
                // Blocks are descended into, not tested as agents themselves.
                if (ocaObjectIdentification.ClassIdentification.ClassID.StartsWith(OcaBlock.ClassID))
                {
                    using (OcaBlockProxy blockManager = new OcaBlockProxy(sessionId, ocaObjectIdentification.ONo))
                    {
                        ReadOnlyCollection<OcaObjectIdentification> allMembers;
                        OcaStatus status = blockManager.GetMembers(out allMembers);

                        if (status == OcaStatus.OK)
                        {
                            // A block whose GetMembers call fails is skipped, and the search goes
                            // on with its siblings.
                            foundSerialAgent = FindSerialNumberAgentRecursive(allMembers, sessionId);
                            if (foundSerialAgent != OcaONo.Invalid)
                            {
                                break;
                            }
                        }
                    }
                }
                else
                {
                    // StartsWith also matches subclasses of the serial-number agent class.
                    if (ocaObjectIdentification.ClassIdentification.ClassID.StartsWith(OmneoSerialNumberAgent.ClassID))
                    {
                        foundSerialAgent = ocaObjectIdentification.ONo;
                        break;
                    }
                }
            }
            // Invalid is returned for an empty list, and each recursive level opens and disposes
            // its own block proxy on the same session.
            return foundSerialAgent;
        }
    }
}
