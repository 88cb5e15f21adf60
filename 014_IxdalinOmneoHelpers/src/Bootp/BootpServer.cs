/*
 * Runs a small BOOTP/DHCP server that hands out private IPv4 addresses drawn from a pool based on
 * the server's own address. Initialize binds a UDP socket and starts two threads. The listener
 * receives requests, chooses an address, broadcasts a reply, queues a notification and then
 * expires stale leases. The notification thread takes items off the queue and raises BootRequest,
 * so event handlers run apart from the listener. Teardown sets m_done, closes the socket and the
 * queue to wake both threads, and joins them. The lease table and the pool cursor are used only
 * from the listener thread.
 */
using System;
using System.Collections.Generic;

using System.Threading;

using System.Net;
using System.Net.Sockets;
using System.Net.NetworkInformation;

using Oca.HostInterface.Interfaces;

namespace Ixdalin.Omneo.Helpers.Bootp
{
    /// <summary>
    /// Outcome reported with each request: Handled when an address was chosen for the client,
    /// Discarded when none was available.
    /// </summary>
    public enum BootpRequestState : Int32
    {
        Handled,
        Discarded
    }

    public class BootpServer : BaseClass
    {
        /// <summary>
        /// One lease: the address given to a hardware address and the time it was last granted or
        /// renewed, which lease expiry compares against.
        /// </summary>
        private class AssignmentData
        {
            IPAddress m_ipAddress;
            DateTime m_dateTime;

            public AssignmentData(IPAddress ipAddress, DateTime dateTime)
            {
                m_ipAddress = ipAddress;
                m_dateTime = dateTime;
            }

            public IPAddress IPAddress
            {
                get { return m_ipAddress; }
            }

            public DateTime DateTime
            {
                get { return m_dateTime; }
                set { m_dateTime = value; }
            }
        }

        /// <summary>
        /// Passed as the boot file name in every reply.
        /// </summary>
        private const String BOOT_FILE_NAME = "boot.img";
        /// <summary>
        /// The standard BOOTP server port (67) and client port (68) are used by the two-argument
        /// constructor.
        /// </summary>
        private const Int32 DEFAULTBOOTPSERVERPORT = 67;
        private const Int32 DEFAULTBOOTPCLIENTPORT = 68;
        /// <summary>
        /// Milliseconds Teardown waits for each thread before aborting it.
        /// </summary>
        private const Int32 THREADJOINTIMEOUT = 3000;

        /// <summary>
        /// Lease lifetime in seconds. It also sets the socket receive timeout, so an idle listener
        /// still wakes up to expire leases.
        /// </summary>
        private Int32 m_maxLeaseTime;
        private IPAddress m_ipAddress;
        private Int32 m_serverPort;
        private Int32 m_clientPort;
        private UdpClient m_server;
        private Boolean m_done;
        private Thread m_listenThread;

        public event EventHandler<BootpRequestEventArgs> BootRequest;

        /// <summary>
        /// Start of the address pool, worked out from the server address by
        /// DetermineBaseClientAddress.
        /// </summary>
        private byte[] m_baseClientAddress;
        /// <summary>
        /// Cursor into the pool. It persists between requests so allocation resumes after the last
        /// address handed out, and wraps to 0 at m_maximumClientAddressOffset.
        /// </summary>
        private Int32 m_currentClientAddressOffset;
        /// <summary>
        /// Number of offsets in the pool, 2 to the power of the host bit count.
        /// </summary>
        private Int32 m_maximumClientAddressOffset;

        /// <summary>
        /// Hands event data from the listener thread to the notification thread.
        /// </summary>
        private BlockingQueue<BootpRequestEventArgs> m_notificationQueue;
        private Thread m_notificationThread;

        /// <summary>
        /// Uses the standard BOOTP ports.
        /// </summary>
        public BootpServer(Int32 maxLeaseTime, IPAddress ipAddress)
            : this(maxLeaseTime, ipAddress, DEFAULTBOOTPSERVERPORT, DEFAULTBOOTPCLIENTPORT)
        { }
        
        public BootpServer(Int32 maxLeaseTime, IPAddress ipAddress, Int32 serverPort, Int32 clientPort)
        {
            if (maxLeaseTime <= 0)
            {
                throw new ArgumentOutOfRangeException("maxLeaseTime", "The value should be larger than 0");
            }
            if (ipAddress == null)
            {
                throw new ArgumentNullException("ipAddress");
            }
            if (AddressFamily.InterNetwork != ipAddress.AddressFamily)
            {
                throw new ArgumentOutOfRangeException("ipAddress", "Only address family InterNetwork supported");
            }

            m_maxLeaseTime = maxLeaseTime;
            m_ipAddress = ipAddress;
            m_serverPort = serverPort;
            m_clientPort = clientPort;
            DetermineBaseClientAddress();
        }

        /// <summary>
        /// Lease table keyed by client hardware address. This initializer runs before any
        /// constructor body, even though it is declared after them.
        /// </summary>
        Dictionary<PhysicalAddress, AssignmentData> m_assignedAddresses = new Dictionary<PhysicalAddress, AssignmentData>();

        /// <summary>
        /// Teardown runs only on an explicit dispose that has not already happened. The finally
        /// block makes sure base cleanup still runs if Teardown throws.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (!Disposed && disposing)	//all cleanup is here and only if disposing..
                {
                    Teardown();
                }
            }
            finally
            {
                base.Dispose(disposing);		// handle any base class cleanup
            }
        }

        /// <summary>
        /// Starts serving. It expects to be called before any request handling and again only after
        /// Teardown, since it binds a new socket and starts new threads each time.
        /// </summary>
        public void Initialize()
        {
            // m_server is null on first use and after Teardown, which is also when Teardown has
            // cleared the queue, so a new queue is created then.
            if (m_server == null)
            {
                m_notificationQueue = new BlockingQueue<BootpRequestEventArgs>();
            }
            m_done = false;

            IPEndPoint localEndPoint = new IPEndPoint(m_ipAddress, m_serverPort);
            m_server = new UdpClient(localEndPoint);
            // The timeout is in milliseconds. For example, a lease time of 60 gives 60000 ms, so
            // Receive throws a SocketException after a minute without traffic and the loop goes on
            // to cleanup.
            m_server.Client.ReceiveTimeout = m_maxLeaseTime * 1000;
            m_server.EnableBroadcast = true;

            m_listenThread = new Thread(Listener);
            m_listenThread.Name = "BootpServerListenThread";
            m_listenThread.Start();

            m_notificationThread = new Thread(RunNotifications);
            m_notificationThread.Name = "BootpServerNotificationThread";
            m_notificationThread.Start();
        }

        /// <summary>
        /// Order matters. Setting m_done first makes both loops exit once they wake. Closing the
        /// socket wakes a blocked Receive, and closing the queue wakes Dequeue. The threads are
        /// joined only after that.
        /// </summary>
        public void Teardown()
        {
            m_done = true;

            if (m_server != null)
            {
                // Closing the listner thread
                m_server.Close();
                m_server = null;
            }

            if (m_notificationQueue != null)
            {
                m_notificationQueue.Close();
            }

            if (m_notificationThread != null)
            {
                // Each thread gets THREADJOINTIMEOUT ms to finish before it is aborted.
                if (!m_notificationThread.Join(THREADJOINTIMEOUT))
                {
                    m_notificationThread.Abort();
                }
                m_notificationThread = null;
            }

            if (m_listenThread != null)
            {
                if (!m_listenThread.Join(THREADJOINTIMEOUT))
                {
                    m_listenThread.Abort();
                }
                m_listenThread = null;
            }
            // Cleared last, after the notification thread has stopped using it.
            m_notificationQueue = null;
        }

        /// <summary>
        /// One pass per received datagram or receive timeout: handle the message, then expire
        /// leases older than m_maxLeaseTime. It stops when m_done is set.
        /// </summary>
        private void Listener()
        {
            while (!m_done)
            {
                try
                {
                    IPEndPoint remoteEndPoint = null;
                    // Local copy, because Teardown may set m_server to null while this pass is
                    // running.
                    UdpClient server = m_server;

                    if (server != null)
                    {
                        // Receive blocks until a datagram arrives or the timeout passes. A null
                        // result from BootpMessage.Create is logged below as an unknown message.
                        BootpMessage msg = BootpMessage.Create(server.Receive(ref remoteEndPoint));

                        if (msg != null)
                        {
                            switch (msg.Type)
                            {
                                case BootpMessage.MessageType.BOOTP_REQUEST:
                                    {
                                        // Request
                                        OcfHostInterface.LogInfo("Received request for hardware address {0}", new object[] { msg.HardwareAddress.ToString() });

                                        BootpVendorOptions vendorOptions = msg.VendorOptions;

                                        BootpDHCPMessageTypeOption messageTypeOption = null;
                                        BootpRequestedIPAddressOption requestedIPAddressOption = null;
                                        BootpParameterRequestListOption parameterRequestListOption = null;

                                        // Keeps the first option of each of the three kinds. Later
                                        // duplicates are ignored.
                                        foreach (BootpOption option in vendorOptions.Options)
                                        {
                                            if (messageTypeOption == null)
                                            {
                                                messageTypeOption = option as BootpDHCPMessageTypeOption;
                                            }

                                            if (requestedIPAddressOption == null)
                                            {
                                                requestedIPAddressOption = option as BootpRequestedIPAddressOption;
                                            }

                                            if (parameterRequestListOption == null)
                                            {
                                                parameterRequestListOption = option as BootpParameterRequestListOption;
                                            }
                                        }

                                        // Find a free address;
                                        IPAddress freeIPAddress = null;

                                        // The address is chosen in priority order: an existing
                                        // lease for this hardware address, with its time
                                        // refreshed; the client's own address; a DHCP Request's
                                        // requested address; then the next free pool address. Each
                                        // step except the first requires the address to be free
                                        // and in range.
                                        if (m_assignedAddresses.ContainsKey(msg.HardwareAddress))
                                        {
                                            OcfHostInterface.LogInfo("Hardware address {0} found in list of assigned addresses", new object[] { msg.HardwareAddress.ToString() });
                                            freeIPAddress = m_assignedAddresses[msg.HardwareAddress].IPAddress;
                                            m_assignedAddresses[msg.HardwareAddress].DateTime = DateTime.Now;
                                        }
                                        else if (IsAddressFreeAndInRange(msg.ClientAddress))
                                        {
                                            OcfHostInterface.LogInfo("Client address {0} of {1} free and in range", new object[] { msg.ClientAddress.ToString(), msg.HardwareAddress.ToString() });
                                            freeIPAddress = msg.ClientAddress;
                                            m_assignedAddresses.Add(msg.HardwareAddress, new AssignmentData(freeIPAddress, DateTime.Now));
                                        }
                                        else if (((messageTypeOption != null) && (messageTypeOption.Type == BootpDHCPMessageTypeOption.MessageType.DhcpRequest)) && (requestedIPAddressOption != null) && IsAddressFreeAndInRange(requestedIPAddressOption.RequestedAddress))
                                        {
                                            OcfHostInterface.LogInfo("DHCP requested address {0} of {1} free and in range", new object[] { requestedIPAddressOption.RequestedAddress.ToString(), msg.HardwareAddress.ToString() });
                                            freeIPAddress = requestedIPAddressOption.RequestedAddress;
                                            m_assignedAddresses.Add(msg.HardwareAddress, new AssignmentData(freeIPAddress, DateTime.Now));
                                        }
                                        else
                                        {
                                            // Null when the pool has no free address, in which
                                            // case no reply is sent and no lease is recorded.
                                            freeIPAddress = GetFreeAddress();
                                            if (freeIPAddress != null)
                                            {
                                                OcfHostInterface.LogInfo("Free address {0} assigned to {1}", new object[] { freeIPAddress.ToString(), msg.HardwareAddress.ToString() });
                                                m_assignedAddresses.Add(msg.HardwareAddress, new AssignmentData(freeIPAddress, DateTime.Now));
                                            }
                                        }

                                        if (freeIPAddress != null)
                                        {
                                            BootpReplyMessage replyMsg = new BootpReplyMessage(msg.HardwareAddressType,
                                                msg.TransactionId, msg.Flags, msg.HardwareAddress,
                                                freeIPAddress, m_ipAddress, null,
                                                Dns.GetHostName(), BOOT_FILE_NAME);

                                            if (vendorOptions != null)
                                            {
                                                // The reply reuses the request's magic cookie.
                                                BootpVendorOptions options = new BootpVendorOptions(vendorOptions.MagicCookie);

                                                // Only requests that carried a DHCP message type get
                                                // one back, and it is always DhcpAck.
                                                if (messageTypeOption != null)
                                                {
                                                    options.AddOption(new BootpDHCPMessageTypeOption(BootpDHCPMessageTypeOption.MessageType.DhcpAck));
                                                }

                                                // The host name option is added only when the client
                                                // listed HostName in its parameter request list.
                                                if (((parameterRequestListOption != null) && System.Linq.Enumerable.Contains(parameterRequestListOption.Parameters, BootpOption.OptionId.HostName)))
                                                {
                                                    options.AddOption(new BootpHostNameOption(Dns.GetHostName()));
                                                }
                                                replyMsg.VendorOptions = options;
                                            }

                                            byte[] data = replyMsg.GetMarshalledData();
                                            // The send goes out as a broadcast to the client port.
                                            // If Teardown has closed the socket by now, Send
                                            // throws ObjectDisposedException, which the catch
                                            // below handles.
                                            if (m_server != null)
                                            {
                                                server.Send(data, data.Length, IPAddress.Broadcast.ToString(), m_clientPort);
                                            }
                                        }

                                        // Every request is queued, whether handled or discarded,
                                        // with the client's own address and the assigned address.
                                        BootpRequestEventArgs requestEventArgs = new BootpRequestEventArgs((freeIPAddress != null) ? BootpRequestState.Handled : BootpRequestState.Discarded,
                                            msg.HardwareAddress, msg.SecondsBooting, msg.ClientAddress, freeIPAddress);
                                        m_notificationQueue.Enqueue(requestEventArgs);
                                    }
                                    break;

                                case BootpMessage.MessageType.BOOTP_REPLY:
                                    {
                                        // Reply
                                        OcfHostInterface.LogInfo("Reply message received from {0}", new object[] { remoteEndPoint.Address.ToString() });
                                    }
                                    break;
                            }
                        }
                        else
                        {
                            OcfHostInterface.LogWarning("Unknown message received from {0}", new object[] { remoteEndPoint.Address.ToString() });
                        }
                    }
                }
                catch (SocketException)
                {
                    // A receive timeout also ends up here, and the loop carries on to cleanup.
                    OcfHostInterface.LogInfo("Socket connection closed", null);
                }
                catch (ObjectDisposedException)
                {
                    OcfHostInterface.LogInfo("Socket connection closed", null);
                }

                // Clean up
                DateTime oldestAllowedDateTime = DateTime.Now.AddSeconds(-m_maxLeaseTime);

                // Expired keys are gathered first and removed afterwards, because a Dictionary
                // cannot be changed while its Keys are being enumerated. With a lease time of 300,
                // an entry last touched more than 300 seconds ago falls before the cutoff and is
                // removed.
                List<PhysicalAddress> assignedAddressesToClean = new List<PhysicalAddress>();
                OcfHostInterface.LogInfo("Cleaning up list of {0} assigned addresses", new object[] { m_assignedAddresses.Count });

                foreach (PhysicalAddress key in m_assignedAddresses.Keys)
                {
                    if (m_assignedAddresses[key].DateTime.CompareTo(oldestAllowedDateTime) < 0)
                    {
                        assignedAddressesToClean.Add(key);
                    }
                }

                foreach (PhysicalAddress key in assignedAddressesToClean)
                {
                    OcfHostInterface.LogInfo("Removing hardware address {0} from list of assigned addresses", new object[] { key.ToString() });
                    m_assignedAddresses.Remove(key);
                }
            }
        }

        /// <summary>
        /// Runs handlers outside the listener thread, so the listener does not wait on them.
        /// </summary>
        private void RunNotifications()
        {
            while (!m_done)
            {
                try
                {
                    // After Teardown closes the queue this throws InvalidOperationException, which
                    // is swallowed. The m_done check then ends the loop.
                    BootpRequestEventArgs requestEventArgs = m_notificationQueue.Dequeue();
                    if (BootRequest != null)
                    {
                        BootRequest(this, requestEventArgs);
                    }
                }
                catch (InvalidOperationException)
                {
                    // The queue has been closed, nothing we can do.
                }
            }
        }

        /// <summary>
        /// Returns false for null, for the server's own address, for an address outside the
        /// server's private range, or for one already leased to any hardware address.
        /// </summary>
        private bool IsAddressFreeAndInRange(IPAddress address)
        {
            bool free = true;

            if (address != null)
            {
                if (m_ipAddress.Equals(address))
                {
                    // Can't be the server ip address
                    free = false;
                }
                else
                {
                    bool inRange = false;

                    byte[] baseAddressBytes = m_ipAddress.GetAddressBytes();
                    byte[] addressBytes = address.GetAddressBytes();

                    switch (baseAddressBytes[0])
                    {
                        case 10:
                            inRange = addressBytes[0] == 10;
                            break;

                        case 172:
                            inRange = (addressBytes[0] == 172) && (addressBytes[1] >= 16) && (addressBytes[1] <= 31);
                            break;

                        case 192:
                            inRange = (addressBytes[0] == 192) && (addressBytes[1] == 168);
                            break;

                        case 169:
                            inRange = (addressBytes[0] == 169) && (addressBytes[1] == 254) && (addressBytes[2] == 255);
                            break;
                    }

                    if (inRange)
                    {
                        // A linear scan of all current leases.
                        foreach (AssignmentData data in m_assignedAddresses.Values)
                        {
                            if (data.IPAddress.Equals(address))
                            {
                                free = false;
                                break;
                            }
                        }
                    }
                    else
                    {
                        free = false;
                    }
                }
            }
            else
            {
                free = false;
            }
            return free;
        }

        private void DetermineBaseClientAddress()
        {
            m_baseClientAddress = m_ipAddress.GetAddressBytes();

            Byte bits = 0;

            switch (m_baseClientAddress[0])
            {
                case 10:
                    m_baseClientAddress[1] = 0;
                    m_baseClientAddress[2] = 0;
                    m_baseClientAddress[3] = 0;
                    bits = 24;
                    break;

                case 172:
                    m_baseClientAddress[1] = 16;
                    m_baseClientAddress[2] = 0;
                    m_baseClientAddress[3] = 0;
                    bits = 20;
                    break;

                case 192:
                    m_baseClientAddress[2] = 0;
                    m_baseClientAddress[3] = 0;
                    bits = 16;
                    break;

                case 169:
                    m_baseClientAddress[1] = 254;
                    m_baseClientAddress[2] = 255;
                    m_baseClientAddress[3] = 0;
                    bits = 8;
                    break;
            }

            // For example, 8 bits gives 256 offsets. An unlisted first octet leaves bits at 0, so
            // there is one offset and the base stays equal to the server address.
            m_maximumClientAddressOffset = (Int32)Math.Pow(2, bits);
        }

        /// <summary>
        /// Walks the pool from the saved cursor and wraps at the end. It returns the first usable
        /// free address, or null once every other offset has been tried.
        /// </summary>
        private IPAddress GetFreeAddress()
        {
            IPAddress freeAddress = null;

            byte[] addrBytes = new byte[m_baseClientAddress.Length];
            // Stopping one offset before the start lets the scan cover the whole range once; a
            // start of 0 is mapped to the last offset instead.
            Int32 startOffset = m_currentClientAddressOffset - 1;

            // With one offset in total, startOffset and the cursor are both 0, so the loop never
            // runs and null is returned.
            if (startOffset < 0)
            {
                startOffset = m_maximumClientAddressOffset - 1;
            }

            while ((freeAddress == null) && (m_currentClientAddressOffset < m_maximumClientAddressOffset) && (m_currentClientAddressOffset != startOffset))
            {
                Array.Copy(m_baseClientAddress, addrBytes, m_baseClientAddress.Length);
                addrBytes[0] += (byte)((m_currentClientAddressOffset >> 24) & 0xFF);
                addrBytes[1] += (byte)((m_currentClientAddressOffset >> 16) & 0xFF);
                addrBytes[2] += (byte)((m_currentClientAddressOffset >> 8) & 0xFF);
                addrBytes[3] += (byte)((m_currentClientAddressOffset) & 0xFF);

                // Addresses ending in .0 or .255 are skipped and never handed out.
                if (addrBytes[3] != 0x00 && addrBytes[3] != 0xFF)
                {
                    IPAddress candidate = new IPAddress(addrBytes);
                    if (IsAddressFreeAndInRange(candidate))
                    {
                        freeAddress = candidate;
                    }
                }
                ++m_currentClientAddressOffset;

                if (m_currentClientAddressOffset >= m_maximumClientAddressOffset)
                {
                    m_currentClientAddressOffset = 0;
                }
            }

            return freeAddress;
        }
    }
}
