using System;
using System.Net;
using System.Net.Sockets;
using Ixdalin.Omneo.Helpers.Tftp;
using Oca.HostInterface.Interfaces;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload.FpgaMicroBlaze
{
    /// <summary>
    /// Implements helper functions to start/stop using TFTP server
    /// </summary>
    internal class TftpServerHelper
    {
        /// <summary>
        /// Default server port for TFTP server
        /// </summary>
        private const int SERVER_PORT = 6708;

        /// <summary>
        /// Passed to Initialize as the handler limit for the one shared server, so all concurrent
        /// updates draw on this single budget.
        /// </summary>
        public const int MAXIMUM_NUMBER_HANDLERS = 100;

        // locker
        private static readonly object s_locker = new object();

        // track number of times the TFTP server was requested to start
        // (due to the fact that more than one FPGA update operation can run at the same time)
        private static uint s_activeClients;

        // maintain only one TFTP server running independent of the number
        // of active FPGA update operations
        private static TftpServer s_server;

        /// <summary>
        /// Raised when the bytes in one or more session datagrams can be accessed by handling TFTPProgressEventArgs
        /// </summary>
        public static event EventHandler<TftpProgressEventArgs> SessionProgress;

        /// <summary>
        /// Raised when a session finished either successfully if TFTPFinishedEventArgs.ErroCode == TFTP_ERROR_CODE.NONE.
        /// In this case the sender of this event is a TFTPClient object and the data can be accessed in event by calling
        /// the Data() function. In case of failure, the sender of this event is the TFTPServer object and the error is
        /// conyeyed by ErrorCode property of the TFTPFinishedEventArgs.
        /// </summary>
        public static event EventHandler<TftpFinishedEventArgs> SessionFinished;

        /// <summary>
        /// End point of the started TFTP server
        /// </summary>
        public static IPEndPoint ServerEndPoint => s_server.LocalEndPoint;

        /// <summary>
        /// Starts using the TFTP server.
        /// </summary>
        /// <param name="localIPAddress">The local IP address to use.</param>
        /// <param name="progressInterval">Progress interval.</param>
        /// <returns><c>true</c> on success, <c>false</c> on failure.</returns>
        public static bool StartUsingServer(IPAddress localIPAddress, byte progressInterval)
        {
            // Starts as true so a caller that just joins a running server reports success. Only
            // the failure paths below set it to false.
            bool successfullyStarted = true;

            lock (s_locker)
            {
                // Only the first caller creates the server. Later callers just join the running
                // one, so their localIPAddress and progressInterval are not used.
                if (s_activeClients == 0)
                {
                    if (localIPAddress != null)
                    {
                        try
                        {
                            // Every update uses the same fixed port, so the devices always reach
                            // the shared server at one address and port.
                            s_server = new TftpServer(localIPAddress, SERVER_PORT);
                            s_server.Initialize(MAXIMUM_NUMBER_HANDLERS, progressInterval);

                            // ServerEndPoint reads the endpoint of the server just created.
                            if (ServerEndPoint != null)
                            {
                                OcfHostInterface.LogInfo("Started TFTP server on {0}:{1}", localIPAddress, ServerEndPoint.Port);
                                // The count goes up only after the endpoint check passes. A failed
                                // start leaves it at zero, so the next caller tries to create a
                                // fresh server.
                                s_activeClients++;
                                // The server's events are forwarded to this helper's static
                                // events. Subscribers then attach once, without holding the server
                                // instance, and stay attached when the server is stopped and
                                // started again.
                                s_server.SessionProgress += OnSessionProgress;
                                s_server.SessionFinished += OnSessionFinished;
                            }
                            else
                            {
                                // A server with no local endpoint is treated as failed to start.
                                // It is torn down and cleared so the next start begins from
                                // nothing.
                                s_server.Teardown();
                                s_server = null;
                                successfullyStarted = false;
                            }
                        }
                        catch (ArgumentOutOfRangeException aoor)
                        {
                            if (s_server?.LocalEndPoint != null)
                            {
                                OcfHostInterface.LogError("Failed to start TFTP server on {0}:{1} ({2})", localIPAddress, s_server.LocalEndPoint.Port, aoor.Message);
                            }
                            else
                            {
                                OcfHostInterface.LogError("Failed to start TFTP server on {0} ({1})", localIPAddress, aoor.Message);
                            }

                            // Each failure path tears down and clears the server, leaving the
                            // count at zero. The next StartUsingServer then creates a new server.
                            s_server?.Teardown();
                            s_server = null;
                            successfullyStarted = false;
                        }
                        catch (ArgumentNullException ane)
                        {
                            if (s_server?.LocalEndPoint != null)
                            {
                                OcfHostInterface.LogError("Failed to start TFTP server on {0}:{1} ({2})", localIPAddress, s_server.LocalEndPoint.Port, ane.Message);
                            }
                            else
                            {
                                OcfHostInterface.LogError("Failed to start TFTP server on {0} ({1})", localIPAddress, ane.Message);
                            }

                            s_server?.Teardown();
                            s_server = null;
                            successfullyStarted = false;
                        }
                        catch (SocketException se)
                        {
                            // The socket failure is logged with its error code but no port, since
                            // the bind may not have produced an endpoint.
                            OcfHostInterface.LogError("Failed to start TFTP server on {0} (socket error {1}, message {2})", localIPAddress, se.SocketErrorCode, se.Message);
                            s_server?.Teardown();
                            s_server = null;
                            successfullyStarted = false;
                        }
                        catch (OutOfMemoryException oome)
                        {
                            if (s_server?.LocalEndPoint != null)
                            {
                                OcfHostInterface.LogError("Failed to start TFTP server on {0}:{1} ({2})", localIPAddress, s_server.LocalEndPoint.Port, oome.Message);
                            }
                            else
                            {
                                OcfHostInterface.LogError("Failed to start TFTP server on {0} ({1})", localIPAddress, oome.Message);
                            }

                            s_server?.Teardown();
                            s_server = null;
                            successfullyStarted = false;
                        }
                        catch (NullReferenceException nre)
                        {
                            if (s_server?.LocalEndPoint != null)
                            {
                                OcfHostInterface.LogError("Failed to start TFTP server on {0}:{1} ({2})", localIPAddress, s_server.LocalEndPoint.Port, nre.Message);
                            }
                            else
                            {
                                OcfHostInterface.LogError("Failed to start TFTP server on {0} ({1})", localIPAddress, nre.Message);
                            }

                            s_server?.Teardown();
                            s_server = null;
                            successfullyStarted = false;
                        }
                    }
                    else
                    {
                        OcfHostInterface.LogError("No local IPv4 address found");
                        successfullyStarted = false;
                    }
                }
                else
                {
                    // A later caller shares the server started by the first, bound to that
                    // caller's address and progress interval.
                    s_activeClients++;
                }
            }

            return successfullyStarted;
        }

        /// <summary>
        /// Stops using the TFTP server. Only when the number of requests goes down to zero
        /// the server will be shut down.
        /// </summary>
        public static void StopUsingServer()
        {
            lock (s_locker)
            {
                s_activeClients--;

                // The server is stopped only when the last user leaves. With three updates
                // running, the first two calls only lower the count, from 3 to 1. The third call
                // shuts the server down.
                if (s_activeClients == 0)
                {
                    // The handlers are detached before teardown, so no progress or finished
                    // notices reach subscribers from a server being shut down.
                    s_server.SessionFinished -= OnSessionFinished;
                    s_server.SessionProgress -= OnSessionProgress;
                    // This logs before s_server is cleared, because ServerEndPoint reads s_server.
                    OcfHostInterface.LogInfo("Stopping TFTP server on {0}", ServerEndPoint.ToString());
                    s_server.Teardown();
                    s_server = null;
                }
            }
        }

        /// <summary>
        /// Adds data to be served by the TFTP server
        /// </summary>
        /// <param name="fileName">File name.</param>
        /// <param name="data">Data to be served.</param>
        /// <returns><c>true</c> on success, <c>false</c> on failure.</returns>
        public static bool AddData(string fileName, byte[] data)
        {
            bool result = false;

            // Returns false when no server is running, so a caller can tell the image was not
            // registered.
            if (s_server != null)
            {
                result = s_server.AddData(fileName, data);
            }

            return result;
        }

        /// <summary>
        /// Removes data from list of data that can be served by TFTP server
        /// </summary>
        /// <param name="fileName">File name.</param>
        public static void RemoveData(string fileName)
        {
            // Removing a name while no server runs does nothing.
            if (s_server != null)
            {
                s_server.RemoveData(fileName);
            }
        }

        /// <summary>
        /// All members are static, so no instance is ever needed.
        /// </summary>
        private TftpServerHelper()
        {
        }

        /// <summary>
        /// Forwards with the original sender. On success this is the client object, on failure the
        /// server object.
        /// </summary>
        private static void OnSessionProgress(object sender, TftpProgressEventArgs e)
        {
            if (SessionProgress != null)
            {
                SessionProgress(sender, e);
            }
        }

        private static void OnSessionFinished(object sender, TftpFinishedEventArgs e)
        {
            if (SessionFinished != null)
            {
                SessionFinished(sender, e);
            }
        }
    }
}
