namespace Ixdalin.Omneo.FirmwareUploadTool.Upload.FpgaMicroBlaze
{
    using System;
    using System.Net;
    using Ixdalin.Omneo.Helpers.Tftp;
    using Oca.HostInterface.Interfaces;

    /// <summary>
    /// Manages a "shared" TFTP server
    /// </summary>
    internal class TftpServerHelper
    {
        /// <summary>
        /// Maximum number of simultaneous TFTP requests to handle
        /// </summary>
        public const int MAXIMUM_NUMBER_HANDLERS = 100;

        /// <summary>
        /// Port on which the TFTP server runs (app setting TftpServerPort, 0 = any free port; default 6708)
        /// </summary>
        private static readonly int SERVER_PORT = int.Parse(System.Configuration.ConfigurationManager.AppSettings["TftpServerPort"] ?? "6708");

        /// <summary>
        /// Object to lock...
        /// </summary>
        private static object m_locker = new object();

        /// <summary>
        /// Number of users of the TFTP server
        /// </summary>
        private static uint m_activeClients;

        /// <summary>
        /// The TFTP server
        /// </summary>
        private static TftpServer m_server;

        /// <summary>
        /// Occurs when progress is made in sending bytes to a client via
        /// a TFTP session.
        /// </summary>
        public static event EventHandler<TftpProgressEventArgs> SessionProgress;

        /// <summary>
        /// Occurs when a TFTP session completes.
        /// </summary>
        public static event EventHandler<TftpFinishedEventArgs> SessionFinished;

        /// <summary>
        /// Gets the server's endpoint
        /// </summary>
        public static IPEndPoint ServerEndPoint
        {
            // This is only valid while at least one user holds the server; with no users m_server
            // is null and reading this throws NullReferenceException.
            get { return m_server.LocalEndPoint; }
        }

        /// <summary>
        /// Starts the TFTP server if no one is using it yet and registers
        /// another user of it.
        /// </summary>
        /// <param name="localIPAddress">The local ip address.</param>
        /// <param name="progressInterval">The progress interval.</param>
        /// <returns>
        ///   <c>true</c> if server property configured; otherwise,
        ///   <c>false</c>
        /// </returns>
        public static bool StartUsingServer(IPAddress localIPAddress, byte progressInterval)
        {
            bool returnValue = true;

            // The count and the server instance change together under this lock, so two uploaders
            // starting at once cannot both create a server on the same port.
            lock (m_locker)
            {
                // If no one is using the server then we need to initialize one...
                if (m_activeClients == 0)
                {
                    // Start it up
                    if (null != localIPAddress)
                    {
                        try
                        {
                            // The server is assigned before Initialize so the catch blocks below
                            // can tear down a partly started server; if this constructor itself
                            // throws, m_server keeps its earlier value, which is null after a
                            // normal stop.
                            m_server = new TftpServer(localIPAddress, SERVER_PORT);
                            m_server.Initialize(MAXIMUM_NUMBER_HANDLERS, progressInterval);

                            // Make sure the server endpoint is populated
                            if (null != ServerEndPoint)
                            {
                                OcfHostInterface.LogInfo("Started TFTP server on {0}:{1}", localIPAddress, ServerEndPoint.Port);
                                // The count goes up only after the endpoint check succeeds, so a
                                // failed start leaves the count at zero and the next caller tries
                                // a fresh start.
                                m_activeClients++;

                                // Handlers are attached once per server instance, not once per
                                // user, so each event is relayed exactly once however many users
                                // share the server.
                                m_server.SessionProgress += new EventHandler<TftpProgressEventArgs>(OnSessionProgress);
                                m_server.SessionFinished  += new EventHandler<TftpFinishedEventArgs>(OnSessionFinished);
                            }
                            else
                            {
                                // Don't know why the server's endpoint is null, but we
                                // probably should clean up anyway
                                m_server.Teardown();
                                m_server = null;
                                returnValue = false;
                            }
                        }
                        catch (ArgumentOutOfRangeException ex)
                        {
                            // A failed start can leave the endpoint unset, so the port is logged
                            // only when it exists.
                            if (null != m_server.LocalEndPoint)
                            {
                                OcfHostInterface.LogError("Failed to start TFTP server on {0}:{1} ({2})",
                                    localIPAddress, m_server.LocalEndPoint.Port, ex.Message);
                            }
                            else
                            {
                                OcfHostInterface.LogError("Failed to start TFTP server on {0} ({1})",
                                    localIPAddress, ex.Message);
                            }

                            // Something bad happened...teardown the server for clean up
                            m_server.Teardown();
                            m_server = null;
                            returnValue = false;
                        }
                        catch (ArgumentNullException ex)
                        {
                            if (null != m_server.LocalEndPoint)
                            {
                                OcfHostInterface.LogError("Failed to start TFTP server on {0}:{1} ({2})",
                                    localIPAddress, m_server.LocalEndPoint.Port, ex.Message);
                            }
                            else
                            {
                                OcfHostInterface.LogError("Failed to start TFTP server on {0} ({1})",
                                    localIPAddress, ex.Message);
                            }

                            // Something bad happened...teardown the server for clean up
                            m_server.Teardown();
                            m_server = null;
                            returnValue = false;
                        }
                        catch (System.Net.Sockets.SocketException ex)
                        {
                            OcfHostInterface.LogError("Failed to start TFTP server on {0} (socket error {1}, message {2})",
                                localIPAddress, ex.SocketErrorCode, ex.Message);

                            // Something bad happened...teardown the server for clean up
                            if (null != m_server)
                            {
                                m_server.Teardown();
                            }
                            m_server = null;
                            returnValue = false;
                        }
                        catch (OutOfMemoryException ex)
                        {
                            if (null != m_server.LocalEndPoint)
                            {
                                OcfHostInterface.LogError("Failed to start TFTP server on {0}:{1} ({2})",
                                    localIPAddress, m_server.LocalEndPoint.Port, ex.Message);
                            }
                            else
                            {
                                OcfHostInterface.LogError("Failed to start TFTP server on {0} ({1})",
                                    localIPAddress, ex.Message);
                            }

                            // Something bad happened...teardown the server for clean up
                            m_server.Teardown();
                            m_server = null;
                            returnValue = false;
                        }
                        catch (NullReferenceException ex)
                        {
                            if (null != m_server.LocalEndPoint)
                            {
                                OcfHostInterface.LogError("Failed to start TFTP server on {0}:{1} ({2})",
                                    localIPAddress, m_server.LocalEndPoint.Port, ex.Message);
                            }
                            else
                            {
                                OcfHostInterface.LogError("Failed to start TFTP server on {0} ({1})",
                                    localIPAddress, ex.Message);
                            }

                            // Something bad happened...teardown the server for clean up
                            m_server.Teardown();
                            m_server = null;
                            returnValue = false;
                        }
                    }
                    else
                    {
                        OcfHostInterface.LogError("No local IPv4 address found");
                        // With no address the server is never built and the count stays at zero,
                        // so the caller must not call StopUsingServer for this failed attempt.
                        returnValue = false;
                    }
                }
                else
                {
                    // A server already exists, so later users only add to the count; their
                    // localIPAddress and progressInterval are ignored and the first user's
                    // settings stay in force.
                    m_activeClients++;
                }
            }

            // A false result means this caller was not counted as a user.
            return returnValue;
        }

        /// <summary>
        /// Releases a hold on the TFTP server initiated by calling StartUsingServer()
        /// </summary>
        public static void StopUsingServer()
        {
            lock (m_locker)
            {
                // The count is unsigned, so a call with no matching successful StartUsingServer
                // wraps it to uint.MaxValue and the server is then never torn down.
                m_activeClients--;

                // Only the last user tears the server down; for example, with three users the
                // first two calls only lower the count to 2 and then to 1.
                if (0 == m_activeClients)
                {
                    // Handlers are detached before Teardown so a session ending during shutdown is
                    // not relayed to subscribers of this helper.
                    m_server.SessionFinished -= new EventHandler<TftpFinishedEventArgs>(OnSessionFinished);
                    m_server.SessionProgress -= new EventHandler<TftpProgressEventArgs>(OnSessionProgress);

                    // Nobody needs the server anymore, so tear it down
                    OcfHostInterface.LogInfo("Stopping TFTP server on {0}", ServerEndPoint.ToString());
                    m_server.Teardown();
                    m_server = null;
                }
            }
        }

        /// <summary>
        /// Make data available to the TFTP server
        /// </summary>
        /// <param name="fileName">Name of the file.
        /// NOTE: because this is part of the IP agreement with the device,
        /// this filename must be all uppercase</param>
        /// <param name="data">The data associated with the file.</param>
        /// <returns><c>true</c> if the data was added; otherwise <c>false</c></returns>
        public static bool AddData(string fileName, byte[] data)
        {
            bool returnValue = false;

            // This read is not under the lock, so data can only be published while the caller
            // holds a StartUsingServer registration; with no server it returns false.
            if (null != m_server)
            {
                returnValue = m_server.AddData(fileName, data);
            }

            return returnValue;
        }

        /// <summary>
        /// Remove data from the TFTP server
        /// </summary>
        /// <param name="fileName">Name of the file to remove</param>
        public static void RemoveData(string fileName)
        {
            // Removing data with no running server does nothing, so cleanup after the last
            // StopUsingServer is harmless.
            if (null != m_server)
            {
                m_server.RemoveData(fileName);
            }
        }

        /// <summary>
        /// Class is not externally constructible...
        /// </summary>
        private TftpServerHelper()
        {
        }

        /// <summary>
        /// Session progress handler
        /// </summary>
        /// <param name="sender">Object posting the event</param>
        /// <param name="e">TFTP progress event data</param>
        private static void OnSessionProgress(object sender, TftpProgressEventArgs e)
        {
            // The static events outlive any single server instance, so subscribers stay attached
            // across server restarts.
            if (null != SessionProgress)
            {
                SessionProgress(sender, e);
            }
        }

        /// <summary>
        /// Session Finished handler
        /// </summary>
        /// <param name="sender">Object posting the event</param>
        /// <param name="e">TFTP complete event data</param>
        private static void OnSessionFinished(object sender, TftpFinishedEventArgs e)
        {
            if (null != SessionFinished)
            {
                SessionFinished(sender, e);
            }
        }
    }
}
