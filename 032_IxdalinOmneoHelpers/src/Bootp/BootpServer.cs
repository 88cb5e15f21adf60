/*
 * Answers BOOTP and DHCP-style address requests on a UDP socket by giving each client hardware
 * address an IPv4 address from a private range derived from the server's own address. Initialize
 * opens the socket and starts two threads. The listener parses each request, picks an address,
 * sends the reply and queues a BootpRequestEventArgs. The notification thread takes those from the
 * queue and raises BootRequest. Assignments live in a dictionary keyed by hardware address that
 * only the listener and its helpers touch, and entries not renewed within the lease time are
 * dropped after each receive or receive timeout.
 */
namespace Ixdalin.Omneo.Helpers.Bootp
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Net;
    using System.Net.NetworkInformation;
    using System.Net.Sockets;
    using System.Threading;

    using Oca.HostInterface.Interfaces;

    public class BootpServer : BaseClass
    {
        /// <summary>
        /// Boot file name written into every reply message.
        /// </summary>
        private const string BOOT_FILE_NAME = "boot.img";
        /// <summary>
        /// Server listen port and client reply port used by the two-argument constructor; the
        /// four-argument constructor replaces both.
        /// </summary>
        private const int DEFAULTBOOTPSERVERPORT = 67;
        private const int DEFAULTBOOTPCLIENTPORT = 68;

        /// <summary>
        /// Milliseconds Teardown waits for each worker thread to end before aborting it.
        /// </summary>
        private const int THREADJOINTIMEOUT = 3000;

        /// <summary>
        /// Raised on the notification thread, not the listener thread, normally once for each
        /// request message, whether it was answered or discarded.
        /// </summary>
        public event EventHandler<BootpRequestEventArgs> BootRequest;

        /// <summary>
        /// Lease time in seconds: how long an assignment lives without renewal, and also the socket
        /// receive timeout, so expired entries are cleared even while no packets arrive.
        /// </summary>
        private int m_maxLeaseTime;
        /// <summary>
        /// The server's own address: the listen address by default, the server address in replies,
        /// and the base for the client address pool.
        /// </summary>
        private IPAddress m_ipAddress;
        /// <summary>
        /// Destination of replies, set by Initialize: the limited broadcast address unless the
        /// BootpReplyAddress setting is given.
        /// </summary>
        private IPAddress m_replyAddress;
        private int m_serverPort;
        private int m_clientPort;

        /// <summary>
        /// Null before Initialize and after Teardown; the listener copies it to a local before each
        /// use.
        /// </summary>
        private UdpClient m_server;
        /// <summary>
        /// Set by Teardown to stop both worker loops; each loop checks it only between passes, so a
        /// blocked receive or dequeue must also be interrupted.
        /// </summary>
        private bool m_done;
        private Thread m_listenThread;

        /// <summary>
        /// Hardware address mapped to its assigned address and last renewal time; read and written
        /// only from the listener thread.
        /// </summary>
        private Dictionary<PhysicalAddress, AssignmentData> m_assignedAddresses = new Dictionary<PhysicalAddress, AssignmentData>();
        /// <summary>
        /// First address of the client pool; each candidate is this address plus an offset, added
        /// byte by byte.
        /// </summary>
        private byte[] m_baseClientAddress;
        /// <summary>
        /// Next pool offset GetFreeAddress tries; it persists between calls so addresses are handed
        /// out in turn, wrapping to zero at the maximum.
        /// </summary>
        private int m_currentClientAddressOffset;
        /// <summary>
        /// Number of offsets in the pool, two to the power of the host bits chosen in
        /// DetermineBaseClientAddress.
        /// </summary>
        private int m_maximumClientAddressOffset;

        /// <summary>
        /// Carries events from the listener to the notification thread so event handlers do not
        /// delay receiving or replying.
        /// </summary>
        private BlockingQueue<BootpRequestEventArgs> m_notificationQueue;
        private Thread m_notificationThread;

        /// <summary>
        /// One assignment: the address given to a hardware address and the time it was last granted
        /// or renewed, which the listener's cleanup compares with the lease time.
        /// </summary>
        class AssignmentData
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
        /// m_ipAddress must be set before DetermineBaseClientAddress, which reads it.
        /// </summary>
        public BootpServer(int maxLeaseTime, IPAddress ipAddress)
        {
            this.m_maxLeaseTime = maxLeaseTime;
            this.m_ipAddress = ipAddress;

            this.m_serverPort = DEFAULTBOOTPSERVERPORT;
            this.m_clientPort = DEFAULTBOOTPCLIENTPORT;

            this.DetermineBaseClientAddress();
        }

        public BootpServer(int maxLeaseTime, IPAddress ipAddress, int serverPort, int clientPort)
        {
            this.m_maxLeaseTime = maxLeaseTime;
            this.m_ipAddress = ipAddress;

            this.m_serverPort = serverPort;
            this.m_clientPort = clientPort;

            this.DetermineBaseClientAddress();
        }

        /// <summary>
        /// Stops threads and socket only when disposing explicitly and not already disposed;
        /// base.Dispose runs in finally so it still runs if Teardown throws.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (!this.Disposed)
                {
                    if (disposing)
                    {
                        this.Teardown();
                    }
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        /// <summary>
        /// Opens the socket and starts both threads. A new queue is made only when no socket is
        /// open, as after construction or Teardown, which discards the old queue.
        /// </summary>
        public void Initialize()
        {
            if (this.m_server == null)
            {
                this.m_notificationQueue = new BlockingQueue<BootpRequestEventArgs>();
            }
            // Cleared so that a server torn down earlier runs its new loops.
            this.m_done = false;

            // A set BootpReplyAddress (an address of this machine) takes the place of the broadcast
            // address for replies and of the server address for listening.
            string replyAddress = Properties.Settings.Default.BootpReplyAddress;
            // IPAddress.Parse throws FormatException on a malformed setting, before any socket is
            // opened.
            this.m_replyAddress = string.IsNullOrEmpty(replyAddress) ? IPAddress.Broadcast : IPAddress.Parse(replyAddress);

            IPEndPoint ep = new IPEndPoint(string.IsNullOrEmpty(replyAddress) ? this.m_ipAddress : this.m_replyAddress, this.m_serverPort);

            this.m_server = new UdpClient(ep);

            // Seconds to milliseconds, so 60 becomes 60000. A timed-out Receive throws
            // SocketException in the listener and lets the cleanup after it run without traffic; a
            // lease of zero makes Receive wait without limit.
            this.m_server.Client.ReceiveTimeout = this.m_maxLeaseTime * 1000;
            // Needed so replies to the broadcast address can be sent.
            this.m_server.EnableBroadcast = true;

            // Started only after the socket exists, since the listener reads m_server on its first
            // pass.
            this.m_listenThread = new Thread(this.Listener);
            this.m_listenThread.Name = "BootpServerListenThread";
            this.m_listenThread.Start();

            this.m_notificationThread = new Thread(this.RunNotifications);
            this.m_notificationThread.Name = "BootpServerNotificationThread";
            this.m_notificationThread.Start();
        }

        /// <summary>
        /// Order matters: m_done is set first, closing the socket makes a pending Receive throw so
        /// the listener reaches its loop check, and closing the queue releases the notification
        /// thread. Each thread then gets THREADJOINTIMEOUT ms before Abort. A second call finds
        /// every field null and only sets m_done.
        /// </summary>
        public void Teardown()
        {
            this.m_done = true;

            if (this.m_server != null)
            {
                this.m_server.Close();
                this.m_server = null;
            }

            if (this.m_notificationQueue != null)
            {
                this.m_notificationQueue.Close();
            }

            if (this.m_notificationThread != null)
            {
                if (!this.m_notificationThread.Join(THREADJOINTIMEOUT))
                {
                    this.m_notificationThread.Abort();
                }

                this.m_notificationThread = null;
            }

            if (this.m_listenThread != null)
            {
                if (!this.m_listenThread.Join(THREADJOINTIMEOUT))
                {
                    this.m_listenThread.Abort();
                }

                this.m_listenThread = null;
            }

            // Dropped only after both threads have stopped, because the listener enqueues into it
            // after every request.
            this.m_notificationQueue = null;
        }

        /// <summary>
        /// Runs on the listen thread. Each pass receives one datagram or times out, handles a
        /// request if one came, then expires stale assignments. Socket errors and disposal are
        /// logged and the loop re-checks m_done, so a closed socket ends the loop while a timeout
        /// just starts the next pass.
        /// </summary>
        private void Listener()
        {
            while (!this.m_done)
            {
                
                try
                {
                    IPEndPoint ep = null;
                    // Local copy, so Teardown clearing the field mid-pass cannot cause a null
                    // dereference here; the closed socket throws instead.
                    UdpClient server = this.m_server;

                    if (server != null)
                    {
                        // Blocks until a datagram arrives or the receive timeout expires; ep
                        // receives the sender's endpoint.
                        Byte[] receiveBytes = server.Receive(ref ep);

                        BootpMessage bootpMessage = BootpMessage.Create(receiveBytes);

                        if (bootpMessage != null)
                        {
                            switch (bootpMessage.Type)
                            {
                                case BootpMessage.MessageType.BOOTP_REQUEST:
                                    OcfHostInterface.LogInfo("Received request for hardware address {0}", bootpMessage.HardwareAddress.ToString());

                                    // Look for a Message Type DHCP option and requested IP address option (if any)
                                    BootpVendorOptions vendorOptions = bootpMessage.VendorOptions;
                                    BootpDHCPMessageTypeOption dhcpMessageTypeOption = null;
                                    BootpRequestedIPAddressOption requestedIPAddressOption = null;
                                    BootpParameterRequestListOption parameterRequestListOption = null;
                                    // Keeps the first option of each kind: the as casts give null
                                    // for options of other kinds, and later duplicates are skipped
                                    // by the null checks.
                                    foreach (var option in vendorOptions.Options)
                                    {
                                        if (dhcpMessageTypeOption == null)
                                        {
                                            dhcpMessageTypeOption = option as BootpDHCPMessageTypeOption;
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
                                    
                                    IPAddress clientIpAddress = null;

                                    //
                                    // Search through and see if this hardware address has an IP address already assigned
                                    // Assigned addresses are only valid for <lease time> seconds, make sure this is still valid.
                                    //
                                    if (m_assignedAddresses.ContainsKey(bootpMessage.HardwareAddress) == true)
                                    {
                                        OcfHostInterface.LogInfo("Hardware address {0} found in list of assigned addresses", bootpMessage.HardwareAddress.ToString());
                                        // A known client keeps its address and has its timestamp
                                        // renewed, even if it now asks for another address.
                                        clientIpAddress = m_assignedAddresses[bootpMessage.HardwareAddress].IPAddress;
                                        m_assignedAddresses[bootpMessage.HardwareAddress].DateTime = System.DateTime.Now;
                                    }
                                    else if (IsAddressFreeAndInRange(bootpMessage.ClientAddress))
                                    {
                                        OcfHostInterface.LogInfo("Client address {0} of {1} free and in range", bootpMessage.ClientAddress.ToString(), bootpMessage.HardwareAddress.ToString());
                                        
                                        // This IP address is in the right range and doesn't conflict with any previously assigned addresses, lets use it!
                                        clientIpAddress = bootpMessage.ClientAddress;
                                        // Add cannot meet an existing key here, since the first
                                        // branch took every hardware address already in the
                                        // dictionary.
                                        m_assignedAddresses.Add(bootpMessage.HardwareAddress, new AssignmentData(clientIpAddress, System.DateTime.Now));
                                    }
                                    else if (dhcpMessageTypeOption != null &&
                                                dhcpMessageTypeOption.Type == BootpDHCPMessageTypeOption.MessageType.DhcpRequest &&
                                                requestedIPAddressOption != null &&
                                                IsAddressFreeAndInRange(requestedIPAddressOption.RequestedAddress))
                                    {
                                        // Reached only for a DHCP Request with a requested address
                                        // option when the client's own address field was unusable.
                                        OcfHostInterface.LogInfo("DHCP requested address {0} of {1} free and in range", requestedIPAddressOption.RequestedAddress.ToString(), bootpMessage.HardwareAddress.ToString());

                                        // Requested address is free and in the right range, use it
                                        clientIpAddress = requestedIPAddressOption.RequestedAddress;
                                        m_assignedAddresses.Add(bootpMessage.HardwareAddress, new AssignmentData(clientIpAddress, System.DateTime.Now));
                                    }
                                    else
                                    {
                                        // Find a free address for our client
                                        clientIpAddress = this.GetFreeAddress();
                                        // Null when the pool has no free address, which includes
                                        // every server address outside the four private prefixes;
                                        // the request is then reported as Discarded and no reply
                                        // is sent.
                                        if (clientIpAddress != null)
                                        {
                                            OcfHostInterface.LogInfo("Free address {0} assigned to {1}", clientIpAddress.ToString(), bootpMessage.HardwareAddress.ToString());
                                            m_assignedAddresses.Add(bootpMessage.HardwareAddress, new AssignmentData(clientIpAddress, System.DateTime.Now));
                                        }
                                    }
                                    
                                    //
                                    // Send the response
                                    //
                                    if (clientIpAddress != null)
                                    {
                                        // Echoes the request's hardware type, transaction id,
                                        // flags and hardware address, and adds the chosen address,
                                        // the server's address, this host's name and the boot file
                                        // name.
                                        BootpReplyMessage replyMessage = new BootpReplyMessage(bootpMessage.HardwareAddressType,
                                                                                                bootpMessage.TransactionId,
                                                                                                bootpMessage.Flags,
                                                                                                bootpMessage.HardwareAddress,
                                                                                                clientIpAddress,
                                                                                                this.m_ipAddress,
                                                                                                null,
                                                                                                Dns.GetHostName(),
                                                                                                BOOT_FILE_NAME);

                                        if (vendorOptions != null)
                                        {
                                            // Reply options reuse the request's magic cookie.
                                            BootpVendorOptions replyVendorOptions = new BootpVendorOptions(vendorOptions.MagicCookie);

                                            if (dhcpMessageTypeOption != null)
                                            {
                                                // Any DHCP message type in the request, Discover
                                                // included, is answered directly with an Ack.
                                                replyVendorOptions.AddOption(new BootpDHCPMessageTypeOption(BootpDHCPMessageTypeOption.MessageType.DhcpAck));
                                            }

                                            // Host name option only when the client listed it in
                                            // its parameter request list.
                                            if (parameterRequestListOption != null && parameterRequestListOption.Parameters.Contains(BootpOption.OptionId.HostName))
                                            {
                                                replyVendorOptions.AddOption(new BootpHostNameOption(Dns.GetHostName()));
                                            }
                                            
                                            replyMessage.VendorOptions = replyVendorOptions;
                                        }

                                        byte[] sendBytes = replyMessage.GetMarshalledData();

                                        // Skipped once Teardown has cleared the field; the send
                                        // itself uses the local copy.
                                        if (this.m_server != null)
                                        {
                                            // Sent to m_replyAddress on the client port, the
                                            // broadcast address unless the setting gives another.
                                            server.Send(sendBytes, sendBytes.Length, this.m_replyAddress.ToString(), this.m_clientPort);
                                        }
                                    }

                                    // Add this to the notification queue
                                    BootpRequestEventArgs evnt = new BootpRequestEventArgs((clientIpAddress != null) ? BootpRequestState.Handled : BootpRequestState.Discarded, 
                                                                                            bootpMessage.HardwareAddress, 
                                                                                            bootpMessage.SecondsBooting, 
                                                                                            bootpMessage.ClientAddress, 
                                                                                            clientIpAddress);
                                    
                                    // Queued for both outcomes: Handled when an address was
                                    // chosen, Discarded otherwise.
                                    this.m_notificationQueue.Enqueue(evnt);
                                    break;

                                case BootpMessage.MessageType.BOOTP_REPLY:
                                    // Replies seen on the port, such as those from other servers,
                                    // are only logged.
                                    OcfHostInterface.LogInfo("Reply message received from {0}", ep.Address.ToString());
                                    break;
                            }
                        }
                        else
                        {
                            OcfHostInterface.LogWarning("Unknown message received from {0}", ep.Address.ToString());
                        }
                    }
                }
                catch (SocketException)
                {
                    // Also reached on a receive timeout; the cleanup below still runs afterwards.
                    OcfHostInterface.LogInfo("Socket connection closed");
                }
                catch (ObjectDisposedException)
                {
                    OcfHostInterface.LogInfo("Socket connection closed");
                }

                //
                // Clean up list of assigned addresses
                //
                DateTime cleanUpDate = System.DateTime.Now.AddSeconds(-this.m_maxLeaseTime);
                // Keys are gathered first and removed afterwards because removing from a
                // Dictionary while enumerating its keys throws. With a 60 s lease, an entry
                // renewed at t=0 is removed by the first cleanup after t=60.
                List<PhysicalAddress> removalList = new List<PhysicalAddress>();

                OcfHostInterface.LogInfo("Cleaning up list of {0} assigned addresses", m_assignedAddresses.Count);
                foreach (PhysicalAddress key in m_assignedAddresses.Keys)
                {
                    if (m_assignedAddresses[key].DateTime.CompareTo(cleanUpDate) < 0)
                    {
                        removalList.Add(key);
                    }
                }

                foreach (PhysicalAddress key in removalList)
                {
                    OcfHostInterface.LogInfo("Removing hardware address {0} from list of assigned addresses", key.ToString());
                    m_assignedAddresses.Remove(key);
                }
            }
        }

        /// <summary>
        /// Runs on the notification thread: takes events in arrival order and raises BootRequest
        /// for each, so handlers run one at a time and never on the listener thread.
        /// </summary>
        void RunNotifications()
        {
            while (!m_done)
            {
                try
                {
                    // Get next event
                    BootpRequestEventArgs evnt = this.m_notificationQueue.Dequeue();

                    // Call event handlers
                    if (this.BootRequest != null)
                    {
                        this.BootRequest(this, evnt);
                    }
                }
                catch (InvalidOperationException)
                {
                } // Queue was closed
            }
        }

        bool IsAddressFreeAndInRange(IPAddress address)
        {
            bool freeAndInRange = true;

            if (address != null)
            {
                // Make sure it isn't our own address
                if (this.m_ipAddress.Equals(address))
                {
                    freeAndInRange = false;
                }
                else
                {
                    // See if it is in the right subnet due to the local server IP address
                    bool inRange = false;
                    byte[] serverIpBytes = this.m_ipAddress.GetAddressBytes();
                    byte[] clientIpBytes = address.GetAddressBytes();

                    switch (serverIpBytes[0])
                    {
                        case 10:
                            inRange = clientIpBytes[0] == 10;
                            break;

                        case 172:
                            inRange = clientIpBytes[0] == 172 && clientIpBytes[1] >= 16 && clientIpBytes[1] <= 31;
                            break;

                        case 192:
                            inRange = clientIpBytes[0] == 192 && clientIpBytes[1] == 168;
                            break;

                        case 169:
                            // Link-local servers accept only 169.254.255.x, the block
                            // DetermineBaseClientAddress pools from.
                            inRange = clientIpBytes[0] == 169 && clientIpBytes[1] == 254 && clientIpBytes[2] == 255;
                            break;
                    }

                    if (inRange)
                    {
                        // Make sure this address isn't used by one of our currently assigned addresses
                        // should remember any addresses from assigned address list are in range due to 
                        //  the assignment selection method
                        foreach (AssignmentData data in m_assignedAddresses.Values)
                        {
                            if (data.IPAddress.Equals(address))
                            {
                                freeAndInRange = false;
                                break;
                            }
                        }
                    }
                    else
                    {
                        freeAndInRange = false;                      
                    }
                }
            }
            else
            {
                freeAndInRange = false;
            }

            return freeAndInRange;
        }

        void DetermineBaseClientAddress()
        {
            m_baseClientAddress = m_ipAddress.GetAddressBytes();
            byte bitNetMask = 0;
            
            switch (this.m_baseClientAddress[0])
            {
                case 10:
                    this.m_baseClientAddress[1] = 0;
                    this.m_baseClientAddress[2] = 0;
                    this.m_baseClientAddress[3] = 0;

                    bitNetMask = 24;
                    break;

                case 172:
                    this.m_baseClientAddress[1] = 16;
                    this.m_baseClientAddress[2] = 0;
                    this.m_baseClientAddress[3] = 0;

                    bitNetMask = 20;
                    break;

                case 192:
                    this.m_baseClientAddress[2] = 0;
                    this.m_baseClientAddress[3] = 0;

                    bitNetMask = 16;
                    break;

                case 169:
                    this.m_baseClientAddress[1] = 254;
                    this.m_baseClientAddress[2] = 255;
                    this.m_baseClientAddress[3] = 0;

                    bitNetMask = 8;
                    break;
            }

            this.m_maximumClientAddressOffset = (int)Math.Pow(2, bitNetMask);
        }

        IPAddress GetFreeAddress()
        {
            IPAddress address = null;

            byte[] clientAddress = new byte[m_baseClientAddress.Length];
            int stopOffset = this.m_currentClientAddressOffset - 1;

            // See if we wrapped around
            if (stopOffset < 0)
            {
                // Starting at offset 0, the walk stops at the last offset instead. With a pool of
                // one, start and stop are both 0 and the loop never runs.
                stopOffset = this.m_maximumClientAddressOffset - 1;
            }

            // Find a free address
            while (address == null && (this.m_currentClientAddressOffset < this.m_maximumClientAddressOffset) && (this.m_currentClientAddressOffset != stopOffset))
            {
                Array.Copy(this.m_baseClientAddress, clientAddress, this.m_baseClientAddress.Length);
                clientAddress[0] += (byte)((this.m_currentClientAddressOffset >> 24) & 255);
                clientAddress[1] += (byte)((this.m_currentClientAddressOffset >> 16) & 255);
                clientAddress[2] += (byte)((this.m_currentClientAddressOffset >> 8) & 255);
                clientAddress[3] += (byte)((this.m_currentClientAddressOffset >> 0) & 255);

                // Don't use the IP address if it is :
                // x.x.x.0 - Network Address
                // x.x.x.255 - Broadcast Address

                if (clientAddress[3] != 0 && clientAddress[3] != 255)
                {
                    IPAddress candidateAddress = new IPAddress(clientAddress);

                    if (IsAddressFreeAndInRange(candidateAddress))
                    {
                        address = candidateAddress;
                    }
                }

                // Advanced even when an address is found, so the next call starts after it.
                this.m_currentClientAddressOffset++;

                // Check for wraparound
                if (this.m_currentClientAddressOffset >= this.m_maximumClientAddressOffset)
                {
                    this.m_currentClientAddressOffset = 0;
                }
            }

            return address;
        }
    }
}
