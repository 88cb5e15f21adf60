/*
 * Runs the TFTP server on loopback and plays the client side by hand with raw UDP messages.
 * StartServer registers FPGA.BIN and records each progress value and the finish event in fields
 * that the tests check. The tests cover a full read, a not-found error and a client abort, and a
 * client that never acknowledges.
 */
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Ixdalin.Omneo.Helpers.Tftp;
using Xunit;

namespace OmneoHelpers.Tests
{
    public class TftpServerTests
    {
        private readonly byte[] m_data = FirmwareImageFileTests.Payload(1300, 3);
        private readonly List<double> m_progress = new List<double>();
        private readonly ManualResetEventSlim m_finished = new ManualResetEventSlim();
        private TftpFinishedEventArgs m_finishedArgs;

        private TftpServer StartServer()
        {
            TftpServer server = new TftpServer(IPAddress.Loopback, 0);
            // Progress events may come from server threads, so the list is locked while it is
            // written.
            server.SessionProgress += (s, e) => { lock (m_progress) m_progress.Add(e.Progress); };
            server.SessionFinished += (s, e) => { m_finishedArgs = e; m_finished.Set(); };
            server.Initialize(2, 1);
            // Only this name is served; any other name in a read request gets a file-not-found
            // error.
            Assert.True(server.AddData("FPGA.BIN", m_data));
            return server;
        }

        private static UdpClient Client()
        {
            UdpClient client = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0));
            client.Client.ReceiveTimeout = 5000;
            return client;
        }

        private static void Send(UdpClient client, TftpMessage message, IPEndPoint to)
        {
            byte[] bytes = message.GetMarshalledData();
            client.Send(bytes, bytes.Length, to);
        }

        private static TftpMessage Receive(UdpClient client, out IPEndPoint from)
        {
            from = null;
            return TftpMessage.Create(client.Receive(ref from));
        }

        [Fact]
        public void ServesFileWithProgressAndFinish()
        {
            using (TftpServer server = StartServer())
            using (UdpClient client = Client())
            {
                Send(client, new TftpRRQMessage("FPGA.BIN", "octet"), server.LocalEndPoint);
                MemoryStream received = new MemoryStream();
                byte[] block;
                do
                {
                    IPEndPoint from;
                    // A client-built timeout would throw on Receive. The cast assumes every reply
                    // in this loop is a data message.
                    TftpDataMessage data = (TftpDataMessage)Receive(client, out from);
                    block = data.GetData();
                    received.Write(block, 0, block.Length);
                    // The ack goes to the endpoint the data came from, not to the server's
                    // listening endpoint, because a TFTP transfer goes on with the sender's port.
                    Send(client, new TftpAckMessage(data.BlockId), from);
                }
                while (block.Length == 512);

                Assert.True(m_finished.Wait(5000));
                Assert.Equal(TftpFinishedEventArgs.TftpFinishedState.Success, m_finishedArgs.State);
                Assert.Equal(m_data, received.ToArray());
                // Progress is the sent share rounded to whole percent: 512/1300 is 39.4 and gives
                // 39, 1024/1300 is 78.8 and gives 79, and then 100.
                Assert.Equal(new double[] { 39, 79, 100 }, m_progress);
            }
        }

        [Fact]
        public void AnswersUnknownFileAndClientErrorWithErrors()
        {
            using (TftpServer server = StartServer())
            using (UdpClient client = Client())
            {
                IPEndPoint from;
                Send(client, new TftpRRQMessage("OTHER.BIN", "octet"), server.LocalEndPoint);
                TftpErrorMessage notFound = (TftpErrorMessage)Receive(client, out from);
                Assert.Equal(TftpErrorMessage.ErrorCode.TFTP_ERROR_FILE_NOT_FOUND, notFound.Error);

                Send(client, new TftpRRQMessage("FPGA.BIN", "octet"), server.LocalEndPoint);
                Assert.IsType<TftpDataMessage>(Receive(client, out from));
                // After one data block the client sends an error instead of an ack, and the test
                // expects the session to finish with the NoAckreceived state.
                Send(client, new TftpErrorMessage(TftpErrorMessage.ErrorCode.TFTP_ERROR_UNDEFINED, "aborted"), from);

                Assert.True(m_finished.Wait(5000));
                Assert.Equal(TftpFinishedEventArgs.TftpFinishedState.NoAckreceived, m_finishedArgs.State);
            }
        }

        [Fact]
        public void SilentClientTimesOut()
        {
            using (TftpServer server = StartServer())
            using (UdpClient client = Client())
            {
                // A 1 s timeout option: the server acknowledges the option and then waits for acks that never come
                Send(client, new TftpRRQMessage("FPGA.BIN", "octet", 1), server.LocalEndPoint);

                // The long wait leaves room for the server to retry before it ends the session
                // with TimeOut.
                Assert.True(m_finished.Wait(30000));
                Assert.Equal(TftpFinishedEventArgs.TftpFinishedState.TimeOut, m_finishedArgs.State);
            }
        }
    }
}
