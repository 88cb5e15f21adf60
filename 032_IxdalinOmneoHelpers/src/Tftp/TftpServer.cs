using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Oca.HostInterface.Interfaces;

namespace Ixdalin.Omneo.Helpers.Tftp
{
    /// <summary>
    /// TFTP server for read requests: listens on one UDP endpoint, serves the files made available
    /// in memory with AddData, and queues each read request for a pool of TftpRequestHandlers,
    /// which send the file from their own sockets. A request for an unknown file is answered with a
    /// TFTP error message.
    /// </summary>
    public class TftpServer : BaseClass
    {
        private const int BUFFSIZE = 1024;
        private const int THREADJOINTIMEOUT = 2000;

        /// <summary>
        /// Called when the progress of a transfer changes
        /// </summary>
        public event EventHandler<TftpProgressEventArgs> SessionProgress;

        /// <summary>
        /// Called when a transfer is finished, either on error or successful
        /// </summary>
        public event EventHandler<TftpFinishedEventArgs> SessionFinished;

        private IPEndPoint m_localEndPoint;
        private Socket m_connection;
        private Dictionary<string, byte[]> m_files = new Dictionary<string, byte[]>();
        private BlockingQueue<ReadRequest> m_readRequestQueue;
        private List<TftpRequestHandler> m_handlers = new List<TftpRequestHandler>();
        private Thread m_listenThread;
        private volatile bool m_bRunning;

        /// <summary>
        /// Gets the endpoint the server listens on (with the actual port once initialized)
        /// </summary>
        public IPEndPoint LocalEndPoint
        {
            get { return m_localEndPoint; }
        }

        public TftpServer(IPAddress localIPAddress, int port)
        {
            if (null == localIPAddress)
            {
                throw new ArgumentNullException("localIPAddress");
            }

            m_localEndPoint = new IPEndPoint(localIPAddress, port);
        }

        protected override void Dispose(bool disposing)
        {
            try
            {
                if (!this.Disposed && disposing)
                {
                    this.Teardown();
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        /// <summary>
        /// Binds the server endpoint and starts the request handlers
        /// </summary>
        /// <param name="maximumNumberOfHandlers">Number of transfers served at the same time</param>
        /// <param name="progressInterval">Percentage interval at which progress is reported</param>
        public void Initialize(int maximumNumberOfHandlers, byte progressInterval)
        {
            if (maximumNumberOfHandlers < 1)
            {
                throw new ArgumentOutOfRangeException("maximumNumberOfHandlers");
            }

            m_readRequestQueue = new BlockingQueue<ReadRequest>();

            m_connection = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp);
            m_connection.Bind(m_localEndPoint);
            m_localEndPoint = (IPEndPoint)m_connection.LocalEndPoint;

            for (int i = 0; i < maximumNumberOfHandlers; ++i)
            {
                TftpRequestHandler handler = new TftpRequestHandler(m_readRequestQueue);
                handler.SessionProgress += OnSessionProgress;
                handler.SessionFinished += OnSessionFinished;
                // Zero retries selects the handler's default
                handler.Initialize(progressInterval, 0);
                m_handlers.Add(handler);
            }

            m_bRunning = true;
            m_listenThread = new Thread(new ThreadStart(this.Listen));
            m_listenThread.Name = "TftpServerListenThread";
            m_listenThread.IsBackground = true;
            m_listenThread.Start();
        }

        /// <summary>
        /// Stops listening and stops the request handlers
        /// </summary>
        public void Teardown()
        {
            m_bRunning = false;

            if (null != m_connection)
            {
                m_connection.Close();
            }

            // Closing the queue wakes the handlers waiting for a request, so they end
            if (null != m_readRequestQueue)
            {
                m_readRequestQueue.Close();
            }

            foreach (TftpRequestHandler handler in m_handlers)
            {
                handler.SessionProgress -= OnSessionProgress;
                handler.SessionFinished -= OnSessionFinished;
                handler.Dispose();
            }
            m_handlers.Clear();

            if (null != m_listenThread)
            {
                if (!m_listenThread.Join(THREADJOINTIMEOUT))
                {
                    m_listenThread.Abort();
                }
                m_listenThread = null;
            }

            m_connection = null;
        }

        /// <summary>
        /// Makes a file available to TFTP clients
        /// </summary>
        /// <returns><c>true</c> if added; <c>false</c> if a file of that name is already there</returns>
        public bool AddData(string fileName, byte[] data)
        {
            if (null == fileName || null == data)
            {
                return false;
            }

            lock (m_files)
            {
                if (m_files.ContainsKey(fileName))
                {
                    return false;
                }
                m_files.Add(fileName, data);
            }

            return true;
        }

        /// <summary>
        /// Withdraws a file from the server
        /// </summary>
        public void RemoveData(string fileName)
        {
            if (null != fileName)
            {
                lock (m_files)
                {
                    m_files.Remove(fileName);
                }
            }
        }

        private void Listen()
        {
            byte[] buffer = new byte[BUFFSIZE];

            while (m_bRunning)
            {
                try
                {
                    EndPoint remote = new IPEndPoint(IPAddress.Any, 0);
                    int bytesReceived = m_connection.ReceiveFrom(buffer, ref remote);

                    byte[] bindata = new byte[bytesReceived];
                    Array.Copy(buffer, bindata, bytesReceived);
                    TftpMessage message = TftpMessage.Create(bindata);

                    TftpRRQMessage readMessage = message as TftpRRQMessage;
                    if (null != readMessage)
                    {
                        byte[] data;
                        bool known;
                        lock (m_files)
                        {
                            known = m_files.TryGetValue(readMessage.FileName, out data);
                        }

                        if (known)
                        {
                            ReadRequest request = new ReadRequest((IPEndPoint)remote, readMessage.FileName, data,
                                                                  readMessage.BlockSize, readMessage.TimeOut, readMessage.Options);

                            // A client repeating its request while it waits is queued once
                            if (!m_readRequestQueue.Contains(request))
                            {
                                m_readRequestQueue.Enqueue(request);
                            }
                        }
                        else
                        {
                            OcfHostInterface.LogWarning("TFTP read request from {0} for unknown file {1}", remote, readMessage.FileName);
                            SendError(remote, TftpErrorMessage.ErrorCode.TFTP_ERROR_FILE_NOT_FOUND, "File not found");
                        }
                    }
                    else if (null != message)
                    {
                        OcfHostInterface.LogWarning("Unexpected TFTP message {0} from {1}", message.Type, remote);
                        SendError(remote, TftpErrorMessage.ErrorCode.TFTP_ERROR_ILLEGAL_OP, "Only read requests are served");
                    }
                }
                catch (SocketException socketException)
                {
                    if (m_bRunning)
                    {
                        OcfHostInterface.LogWarning("TftpServer receive SocketException {0}: {1}", socketException.ErrorCode, socketException.Message);
                    }
                }
                catch (ObjectDisposedException)
                {
                    m_bRunning = false;
                }
                catch (InvalidOperationException)
                {
                    // The request queue was closed
                    m_bRunning = false;
                }
            }
        }

        private void SendError(EndPoint remote, TftpErrorMessage.ErrorCode errorCode, string text)
        {
            byte[] errorData = new TftpErrorMessage(errorCode, text).GetMarshalledData();
            m_connection.SendTo(errorData, remote);
        }

        private void OnSessionProgress(object sender, TftpProgressEventArgs e)
        {
            EventHandler<TftpProgressEventArgs> handler = this.SessionProgress;
            if (null != handler)
            {
                handler(this, e);
            }
        }

        private void OnSessionFinished(object sender, TftpFinishedEventArgs e)
        {
            EventHandler<TftpFinishedEventArgs> handler = this.SessionFinished;
            if (null != handler)
            {
                handler(this, e);
            }
        }
    }
}
