/*
 * Serves queued TFTP read requests one at a time over a single UDP socket on a background thread.
 * Initialize clamps the settings, creates the socket and starts HandleQueue, and Teardown clears
 * the running flag, closes the socket and joins or aborts the thread. For each ReadRequest the
 * worker optionally sends an option acknowledgement as block 0. It then sends DATA blocks through
 * SendData and waits after each send for a reply, taking the next block number from the ACK.
 * Progress is raised through SessionProgress at multiples of the configured percentage.
 * SessionFinished reports success, timeout, an unexpected reply or failure.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Oca.HostInterface.Interfaces;

namespace Ixdalin.Omneo.Helpers.Tftp
{
    internal class TftpRequestHandler : BaseClass
    {
        #region constants

        /// <summary>
        /// Size of the shared receive buffer for client replies. An ACK needs only 4 bytes: a
        /// 2-byte opcode plus a 2-byte block number.
        /// </summary>
        private const int BUFFSIZE = 1024;
        /// <summary>
        /// Used when Initialize is given a retry count of zero or less.
        /// </summary>
        private const int DEFAULT_RETRIES = 10;

        //The error code for socket connection timeouts.
        //Gathered here: http://msdn.microsoft.com/en-us/library/ms740668%28VS.85%29.aspx
        private const int SOCKETEXCEPTIONTIMEOUTERRORCODE = 10060;

        // Static const fields
        private const int DEFAULT_BLOCK_SIZE = 512;
        /// <summary>
        /// Milliseconds Teardown waits for the worker thread to end before aborting it.
        /// </summary>
        private const int THREADJOINTIMEOUT = 2000;

        #endregion constants

        #region events

        /// <summary>
        /// Called when the progress of the transfer changes
        /// </summary>
        public event EventHandler<TftpProgressEventArgs> SessionProgress;

        /// <summary>
        /// Called when the transfer is finished, either on error or successful
        /// </summary>
        public event EventHandler<TftpFinishedEventArgs> SessionFinished;

        #endregion events

        #region fields

        // Socket connection
        private Socket m_connection;

        // message queue
        private BlockingQueue<ReadRequest> m_readRequestQueue;

        // incoming message thread
        private Thread m_handleQueueThread;

        // flag for ending the thread
        private bool m_bRunning;
        
        // update interval
        private double m_progressInterval;

        //Number of times to retry on failed receive operations.
        private int m_nrRetries;
        #endregion fields

        #region constructor/destructor

        /// <summary>
        /// Constructor for the Tftp Transport class
        /// </summary>
        /// <param name="readRequestQueue">the incoming messages queue</param>
        public TftpRequestHandler(BlockingQueue<ReadRequest> readRequestQueue)
        {
            // The handler only consumes from this queue. A null queue makes the worker stop on its
            // first pass.
            m_readRequestQueue = readRequestQueue;
        }

        /// <summary>
        /// Dispose 
        /// </summary>
        /// <param name="disposing">True if we want to do managed object clenaup as well</param>
        protected override void Dispose(bool disposing)
        {
            // The finally block runs base.Dispose even if Teardown throws.
            try
            {
                // Teardown runs only on explicit disposal (disposing true), not on the finalizer
                // path.
                if (!this.Disposed)
                {
                    // If we're disposing 
                    if (disposing)
                    {
                        // Perform managed cleanup here.
                        this.Teardown();
                    }
                }
            }
            finally
            {
                // Call the base class's dispose.
                base.Dispose(disposing);
            }
        }

        #endregion constructor/destructor

        #region methods

        /// <summary>
        /// Enables the TFTP transport
        /// </summary>
        /// <param name="progressInterval">Percentage interval at which progress is reported</param>
        /// <param name="nrRetries">Number of transmit retries</param>
        public void Initialize(byte progressInterval, int nrRetries)
        {
            // Clamps the reporting step to 1..100. A step of 0 would make the progress modulo test
            // in HandleQueue never equal 0. With a step of 25, progress is reported at 0, 25, 50,
            // 75 and 100.
            if (progressInterval == 0)
            {
                m_progressInterval = 1;
            }
            else if (progressInterval > 100)
            {
                m_progressInterval = 100;
            }
            else
            {
                m_progressInterval = progressInterval;
            }

            // Zero or negative counts fall back to DEFAULT_RETRIES (10).
            if (nrRetries > 0)
            {
                m_nrRetries = nrRetries;
            } 
            else
            {
                m_nrRetries = DEFAULT_RETRIES;
            }

            // IPv4 UDP socket that is not bound explicitly. The first SendTo binds it to an
            // ephemeral local port, which all transfers then share.
            m_connection = new Socket(AddressFamily.InterNetwork,
                                      SocketType.Dgram,
                                      ProtocolType.Udp);
            m_handleQueueThread = new Thread(new ThreadStart(this.HandleQueue));
            // Set before Start so the worker loop does not see false and exit at once.
            m_bRunning = true;
            m_handleQueueThread.Name = "TftpRequestHandlerHandleQueueThread";
            m_handleQueueThread.Start();
        }

        /// <summary>
        /// Disables the TFTP transport
        /// </summary>
        public void Teardown()
        {
            // Cleared first so the worker leaves its loop after the current iteration.
            m_bRunning = false;

            if (m_connection != null)
            {
                // Closing the socket makes a blocking ReceiveFrom in the worker throw, which ends
                // the current transfer.
                m_connection.Close();
            }

            if (m_handleQueueThread != null)
            {
                // If the worker is still running after THREADJOINTIMEOUT ms, it is aborted.
                if (!m_handleQueueThread.Join(THREADJOINTIMEOUT))
                {
                    m_handleQueueThread.Abort();
                    m_handleQueueThread = null;
                }
            }

            // SendData checks this reference for null before sending.
            m_connection = null;
        }

        /// <summary>
        /// Thread function that can handle queueing of requestes
        /// </summary>
        private void HandleQueue()
        {
            // One buffer is reused for every receive. Received bytes are copied out before
            // parsing.
            byte[] buffer = new byte[BUFFSIZE];

            // Each pass takes one request and runs its whole transfer before the next is dequeued.
            while (m_bRunning)
            {
                try
                {
                    if (m_readRequestQueue != null)
                    {
                        ReadRequest request = m_readRequestQueue.Dequeue();

                        // Example: a request with TimeOut 2 that is dequeued more than 2 s after
                        // creation is skipped without any reply or SessionFinished event.
                        if (request.RequestTime + new TimeSpan(0, 0, request.TimeOut) < DateTime.Now)
                        {
                            //Done't even handle file requests if they are already obsolete.
                            OcfHostInterface.LogInfo("TftpRequestHandler ignore obsolete RRQ from {0} for file {1}", request.EndPoint.ToString(), request.FileName);
                            continue;
                        }

                        // DATA blocks are numbered from 1. Block 0 stands for the option
                        // acknowledgement and the client's ACK 0 to it.
                        ushort onBlockNr = 1;
                        bool bsendMore = true;
                        // Per-transfer retry budget. It is restored to m_nrRetries on every ACK
                        // received.
                        int nrRetries = m_nrRetries;
                        ushort blockSize = request.BlockSize;

                        // The socket-wide receive timeout is set per request, converting seconds
                        // to milliseconds. For example, 2 becomes 2000 ms.
                        m_connection.ReceiveTimeout = request.TimeOut * 1000;

                        IPEndPoint endpoint = request.EndPoint;

                        // The file must fit into the range of block numbers
                        if (request.Data.Length < ushort.MaxValue * blockSize)
                        {
                            // With negotiated options the loop starts at block 0, so the first
                            // send is the OACK rather than DATA block 1.
                            if (request.Options.Count > 0)
                            {
                                onBlockNr = 0;
                            }

                            // -1 matches no real percentage, so the first progress value that hits
                            // the interval, including 0, is reported.
                            double lastProgress = -1;

                            while (bsendMore)
                            {
                                // Receive buffer
                                EndPoint recvEndpoint = endpoint;
                                // Stays false when the OACK or DATA send fails, which leads to the
                                // UnknownFailure branch at the end of this loop.
                                bool sentSuccess = false;

                                // Sent whenever options exist and block 0 is still expected,
                                // including again after a missed ACK 0.
                                if (request.Options.Count > 0 && onBlockNr == 0)
                                {
                                    byte[] oackData = new TftpOAckMessage(request.Options).GetMarshalledData();

                                    bool oackSent = false;
                                    try
                                    {
                                        // Counts as sent only if the whole datagram went out.
                                        oackSent = oackData.Length == m_connection.SendTo(oackData, endpoint);
                                    }
                                    catch (SocketException socketException)
                                    {
                                        OcfHostInterface.LogWarning("TftpRequestHandler option ack SocketException {0} while communicating with {1}: {2}",
                                                                    socketException.ErrorCode, endpoint, socketException);
                                    }

                                    if (oackSent)
                                    {
                                        onBlockNr = 0;
                                        sentSuccess = true;
                                    }
                                    else
                                    {
                                        OcfHostInterface.LogWarning("Failed to send option ack, using default values");
                                        blockSize = DEFAULT_BLOCK_SIZE;
                                        onBlockNr = 1;
                                    }
                                }
                                else
                                {
                                    // SendData returns false once the block's offset is past the
                                    // end of the data, or on a socket error.
                                    sentSuccess = SendData(endpoint, onBlockNr, request.Data, blockSize);
                                }

                                if (sentSuccess)
                                {
                                    try
                                    {
                                        // Blocks for up to ReceiveTimeout. A timeout arrives as a
                                        // SocketException, handled in the catch below.
                                        int bytesReceived = m_connection.ReceiveFrom(buffer, ref recvEndpoint);

                                        //If additional messages came in while processing an ack, clean it all up now.
                                        while (m_connection.Available > 0)
                                        {
                                            // Drains queued datagrams and keeps only the last. For
                                            // example, if ACK 4 and ACK 5 are both waiting, only
                                            // the bytes of ACK 5 are parsed.
                                            bytesReceived = m_connection.ReceiveFrom(buffer, ref recvEndpoint);
                                        }

                                        // The reply must come from the request's original address
                                        // and port. A reply from anywhere else is treated like an
                                        // empty receive and uses up a retry.
                                        if (bytesReceived > 0 && request.EndPoint.Equals(recvEndpoint))
                                        {
                                            // Copy data from buffer
                                            byte[] bindata = new byte[bytesReceived];
                                            // Copying exactly bytesReceived bytes lets
                                            // TftpMessage.Create take the datagram length as
                                            // ExpectedLength.
                                            Array.Copy(buffer, bindata, bytesReceived);

                                            // Update current endpoint
                                            endpoint = (IPEndPoint)recvEndpoint;

                                            // Create message
                                            TftpMessage message = TftpMessage.Create(bindata);

                                            // A reply that Create cannot parse is ignored. The
                                            // loop then resends the current block without using a
                                            // retry.
                                            if (message != null)
                                            {
                                                if (TftpMessage.MessageType.TFTP_ACK == message.Type)
                                                {
                                                    // Create builds a TftpAckMessage for the ACK opcode,
                                                    // so this cast succeeds.
                                                    TftpAckMessage ackMessage = message as TftpAckMessage;

                                                    // We've got an ack, so reset the retries
                                                    nrRetries = m_nrRetries;

                                                    // Wait for TFTP_ACK
                                                    if (ackMessage.Block == onBlockNr)
                                                    {
                                                        //We're expecting this one.
                                                        onBlockNr++;
                                                    }
                                                    else
                                                    {
                                                        //The client must be acking what it received, which is technically against the rfc.
                                                        if (onBlockNr != ackMessage.Block + 1)
                                                        {
                                                            OcfHostInterface.LogWarning("Got ack for block {0} but currentblock = {1} (Endpoint {2})",
                                                                                        ackMessage.Block, onBlockNr,
                                                                                        endpoint);
                                                        }
                                                        // Example: expecting block 5, an ACK 4 gives 5 again
                                                        // without a warning, so block 5 is resent; an ACK 7
                                                        // logs a warning and moves on to 8. The ushort cast
                                                        // wraps 65535 + 1 to 0.
                                                        onBlockNr = (ushort)(ackMessage.Block + 1);
                                                    }

                                                    // Trigger progress
                                                    double progress = Math.Round(Math.Min(100d * FileOffset(onBlockNr, blockSize) / (double)request.Data.Length, 100), 0);
                                                    // Example: a 10000-byte file with 512-byte blocks
                                                    // after ACK 10 gives onBlockNr 11 and offset 5120,
                                                    // so 51.2 rounds to 51. With a step of 1 this is
                                                    // reported; with a step of 25 it is not. Equal
                                                    // repeated values are not reported twice.
                                                    if (0 == progress % m_progressInterval &&
                                                        !progress.Equals(lastProgress))
                                                    {
                                                        lastProgress = progress;

                                                        if (this.SessionProgress != null)
                                                        {
                                                            this.SessionProgress(this, new TftpProgressEventArgs(endpoint.Address.ToString(),
                                                                                                                 endpoint.Port,
                                                                                                                 request.FileName,
                                                                                                                 lastProgress));
                                                        }
                                                    }

                                                    // Check if done
                                                    if (FileOffset(onBlockNr, blockSize) > request.Data.Length)
                                                    {
                                                        // Done once the next block would start past the
                                                        // data. For a 1024-byte file at 512, block 3 has
                                                        // offset 1024, which is not past the end, so an
                                                        // empty block 3 is sent as the final packet. ACK 3
                                                        // then gives offset 1536 and the transfer succeeds.
                                                        if (this.SessionFinished != null)
                                                        {
                                                            this.SessionFinished(this, new TftpFinishedEventArgs(endpoint.Address.ToString(),
                                                                                                                 endpoint.Port,
                                                                                                                 request.FileName,
                                                                                                                 TftpFinishedEventArgs.TftpFinishedState.Success));
                                                        }

                                                        bsendMore = false;
                                                    }
                                                }
                                                else
                                                {
                                                    //The client is responding in an unexpected way, so we'll just drop the connection.
                                                    if (this.SessionFinished != null)
                                                    {
                                                        // Any parsed reply other than an ACK, such as an
                                                        // ERROR, ends the transfer with NoAckreceived.
                                                        this.SessionFinished(this, new TftpFinishedEventArgs(endpoint.Address.ToString(),
                                                                                                             endpoint.Port,
                                                                                                             request.FileName,
                                                                                                             TftpFinishedEventArgs.TftpFinishedState.NoAckreceived));
                                                    }
                                                    OcfHostInterface.LogWarning("Received unexpected message {0} from {1}. Closing connection", message.Type, endpoint);
                                                    bsendMore = false;
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // The budget is checked before it is decremented, so
                                            // with 10 retries the eleventh miss ends the transfer.
                                            // Each earlier miss goes round the loop and resends
                                            // the current block, or the OACK at block 0.
                                            OcfHostInterface.LogWarning("No bytes received: retries left={0} (Endpoint {1})", nrRetries, endpoint);
                                            if (nrRetries <= 0)
                                            {
                                                bsendMore = false;
                                                if (this.SessionFinished != null)
                                                {
                                                    this.SessionFinished(this, new TftpFinishedEventArgs(endpoint.Address.ToString(),
                                                                                                         endpoint.Port,
                                                                                                         request.FileName,
                                                                                                         TftpFinishedEventArgs.TftpFinishedState.TimeOut));
                                                }
                                            }
                                            nrRetries--;
                                        }
                                    }
                                    catch (SocketException socketException)
                                    {
                                        // 10060 is the Winsock code for a receive timeout; any
                                        // other socket error aborts the transfer and raises
                                        // SessionFinished with UnknownFailure.
                                        if (socketException.ErrorCode == SOCKETEXCEPTIONTIMEOUTERRORCODE)
                                        {
                                            // Same budget and resend behaviour as an empty or
                                            // foreign reply. Both paths share nrRetries.
                                            OcfHostInterface.LogInfo("Ack receive timeout; retries left={0} (Endpoint {1}, file {2})", nrRetries, endpoint, request.FileName);
                                            if (nrRetries <= 0)
                                            {
                                                bsendMore = false;
                                                if (this.SessionFinished != null)
                                                {
                                                    this.SessionFinished(this, new TftpFinishedEventArgs(endpoint.Address.ToString(),
                                                                                                         endpoint.Port,
                                                                                                         request.FileName,
                                                                                                         TftpFinishedEventArgs.TftpFinishedState.TimeOut));
                                                }
                                            }
                                            nrRetries--;
                                        }
                                        else
                                        {
                                            // Other socket errors, including the socket being
                                            // closed by Teardown, end the transfer immediately.
                                            OcfHostInterface.LogWarning("TftpRequestHandler Receive SocketException {0} while communicating with {1}: {2}",
                                                                  socketException.ErrorCode, endpoint, socketException);
                                            if (this.SessionFinished != null)
                                            {
                                                this.SessionFinished(this, new TftpFinishedEventArgs(endpoint.Address.ToString(),
                                                                                                     endpoint.Port,
                                                                                                     request.FileName,
                                                                                                     TftpFinishedEventArgs.TftpFinishedState.UnknownFailure));
                                            }
                                            bsendMore = false;
                                        }
                                    }
                                }
                                else
                                {
                                    // Reached when SendData returns false or the OACK was not
                                    // fully sent. The transfer ends with UnknownFailure.
                                    if (this.SessionFinished != null)
                                    {
                                        this.SessionFinished(this, new TftpFinishedEventArgs(endpoint.Address.ToString(),
                                                                                             endpoint.Port,
                                                                                             request.FileName,
                                                                                             TftpFinishedEventArgs.TftpFinishedState.UnknownFailure));
                                    }
                                    bsendMore = false;
                                }
                            }
                        }
                        else
                        {
                            // The file is too large for the block size
                            if (this.SessionFinished != null)
                            {
                                // Data.Length must be under 65535 × blockSize. For example, that
                                // is 33553920 bytes at 512. Larger data is refused without sending
                                // anything.
                                this.SessionFinished(this, new TftpFinishedEventArgs(endpoint.Address.ToString(),
                                                                                     endpoint.Port,
                                                                                     request.FileName,
                                                                                     TftpFinishedEventArgs.TftpFinishedState.UnknownFailure));
                            }
                            bsendMore = false;
                        }
                    }
                    else
                    {
                        // A null queue stops the worker thread for good.
                        m_bRunning = false;
                    }
                }
                catch (InvalidOperationException)
                {
                    // An InvalidOperationException anywhere in an iteration stops the worker
                    // thread.
                    m_bRunning = false;
                }
                catch (SocketException socketException)
                {
                    OcfHostInterface.LogError("TftpRequestHandler SocketException {0}: {1}", socketException.ErrorCode, socketException);
                    // Socket errors not handled inside the transfer, for example when setting
                    // ReceiveTimeout, stop the worker thread, not just the current transfer.
                    m_bRunning = false;
                }
            }
        }

        /// <summary>
        /// Private method for sending data
        /// </summary>
        /// <param name="endpoint">the destination endpoint</param>
        /// <param name="blockNumber">the data block number</param>
        /// <param name="data">an byte array containing the data to be sent</param>
        /// <param name="blockSize">the size of the block</param>
        /// <returns>true if the message is successfully sent</returns>
        private bool SendData(EndPoint endpoint, int blockNumber, byte[] data, ushort blockSize)
        {
            bool bSuccess = false;
            // Byte offset where this block starts, from FileOffset.
            int toRead = FileOffset(blockNumber, blockSize);

            // toRead equal to Data.Length is allowed, which yields the empty final block when the
            // data is an exact multiple of blockSize. An offset past the end returns false.
            if (toRead <= data.Length)
            {
                //copy the data over so that we can allow for data packets smaller than the block length
                byte[] sendData = new byte[Math.Min(blockSize, data.Length - toRead)];
                // The last block may be short. For example, block 3 of a 1300-byte file at 512
                // starts at 1024 and carries 276 bytes.
                Array.Copy(data, toRead, sendData, 0, sendData.Length);

                // The block number is cast to ushort to match the two-byte wire field.
                TftpDataMessage message = new TftpDataMessage((ushort)blockNumber, sendData);

                try
                {
                    //The m_connection object could get disposed of while we're in here
                    if (this.m_connection != null)
                    {
                        // The SendTo return value is not compared with the datagram length.
                        m_connection.SendTo(message.GetMarshalledData(), endpoint);
                        bSuccess = true;
                    }
                }
                catch (SocketException)
                {
                    // A socket error returns false, and HandleQueue then ends the transfer with
                    // UnknownFailure.
                    bSuccess = false;
                }
            }

            return bSuccess;
        }

        /// <summary>
        /// method to calculate where we read/write to next
        /// </summary>
        /// <param name="blockNr"></param>
        /// <param name="blockSize"></param>
        /// <returns></returns>
        private static int FileOffset(int blockNr, ushort blockSize)
        {
            // Block 1 starts at 0 and block n at (n - 1) × blockSize, so block 3 at 512 starts at
            // 1024. Block 0 gives -blockSize and only appears in the progress calculation after
            // ACK 0.
            return (blockNr - 1) * blockSize;
        }

        #endregion methods
    }
}
