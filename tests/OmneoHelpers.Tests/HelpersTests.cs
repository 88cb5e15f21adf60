using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using Ixdalin.Omneo.Helpers;
using Ixdalin.Omneo.Helpers.Bootp;
using Ixdalin.Omneo.Helpers.Properties;
using Xunit;

namespace OmneoHelpers.Tests
{
    public class HelpersTests
    {
        [Fact]
        public void AnswersBootRequestAtThisMachine()
        {
            WithBootpServer(60, (client, server, serverPort) =>
            {
                BootpRequestEventArgs request = null;
                ManualResetEventSlim notified = new ManualResetEventSlim();
                // The event is raised on the server's side, so the test waits on the event object
                // before reading request.
                server.BootRequest += (s, e) => { request = e; notified.Set(); };
                server.Initialize();

                PhysicalAddress mac = PhysicalAddress.Parse("001C44000001");
                byte[] bytes = new BootpRequestMessage(BootpMessage.HardwareType.Ethernet, 1234, 0, mac, 0, 3, null).GetMarshalledData();
                client.Send(bytes, bytes.Length, new IPEndPoint(IPAddress.Loopback, serverPort));

                client.Client.ReceiveTimeout = 5000;
                IPEndPoint from = null;
                BootpMessage reply = BootpMessage.Create(client.Receive(ref from));

                Assert.Equal(BootpMessage.MessageType.BOOTP_REPLY, reply.Type);
                Assert.Equal(1234, reply.TransactionId);
                Assert.Equal(mac, reply.HardwareAddress);
                Assert.Equal(IPAddress.Parse("169.254.255.1"), reply.AssignedClientAddress);
                Assert.True(notified.Wait(5000));
                Assert.Equal(BootpRequestState.Handled, request.State);
                Assert.Equal("169.254.255.1", request.AssignedAddress);
            });
        }

        [Fact]
        public void AnswersNewClientsOnceTheLeasesOfAFullRangeExpire()
        {
            // A lease time of 1 lets the leases expire within the 2.5 s pause before the last
            // request.
            WithBootpServer(1, (client, server, serverPort) =>
            {
                server.Initialize();
                client.Client.ReceiveTimeout = 5000;
                // 254 devices take every address of the range, then their leases run out
                for (int i = 1; i <= 255; i++)
                {
                    // Requests 1 to 254 use up the range; request 255 gets a reply only after the
                    // pause, once the earlier leases have expired.
                    if (i == 255)
                    {
                        Thread.Sleep(2500);
                    }
                    // Each device gets its own MAC address: for i = 255, "0FF" is appended, giving
                    // 001C440000FF. The transaction id is i, so each reply can be matched to its
                    // request.
                    byte[] bytes = new BootpRequestMessage(BootpMessage.HardwareType.Ethernet, i, 0, PhysicalAddress.Parse("001C44000" + i.ToString("X3")), 0, 3, null).GetMarshalledData();
                    client.Send(bytes, bytes.Length, new IPEndPoint(IPAddress.Loopback, serverPort));
                    IPEndPoint from = null;
                    Assert.Equal(i, BootpMessage.Create(client.Receive(ref from)).TransactionId);
                }
            });
        }

        [Fact]
        public void RefusesBootRequestCutShort()
        {
            byte[] bytes = new BootpRequestMessage(BootpMessage.HardwareType.Ethernet, 1234, 0, PhysicalAddress.Parse("001C44000001"), 0, 3, null).GetMarshalledData();
            // 100 bytes is well short of the fixed BOOTP header, so Create must return null
            // instead of a partly filled message.
            Assert.Null(BootpMessage.Create(bytes.Take(100).ToArray()));
        }

        [Fact]
        public void RunsQueuedWorkAfterAMethodFails()
        {
            // With one worker, the second item runs only if that worker survives the exception
            // thrown by the first.
            using (ManagedThreadPool pool = new ManagedThreadPool(1))
            {
                ManualResetEventSlim ran = new ManualResetEventSlim();
                pool.Execute(args => { throw new InvalidOperationException("device lost"); });
                pool.Execute(args => ran.Set());
                Assert.True(ran.Wait(5000));
            }
        }

        [Fact]
        public void WritesLogFile()
        {
            string dir = Path.Combine(Path.GetTempPath(), "log-" + Guid.NewGuid().ToString("N"));
            try
            {
                FileLogger logger = new FileLogger(dir, "upload_");
                // the uploaders of several devices log at the same time
                string[] messages = Enumerable.Range(0, 2000).Select(i => "device " + i + " updated").ToArray();
                // The lines come in no fixed order, so the comparison below sorts both sides.
                Parallel.ForEach(messages, logger.AddLogMessage);
                // Shutdown comes before reading, so every queued line is in the file. Single then
                // requires exactly one upload_*.txt file.
                logger.Shutdown();

                string file = Directory.GetFiles(dir, "upload_*.txt").Single();
                Assert.Equal(messages.OrderBy(m => m), File.ReadAllLines(file).OrderBy(m => m));
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }

        // A BOOTP server on this machine that replies to 127.0.0.1, and a client on another port.
        private static void WithBootpServer(int leaseTime, Action<UdpClient, BootpServer, int> test)
        {
            Settings.Default.BootpReplyAddress = "127.0.0.1";
            int serverPort;
            // Binding to port 0 lets the system pick a free port; the probe is disposed so the
            // server can bind that port.
            using (UdpClient probe = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
            {
                serverPort = ((IPEndPoint)probe.Client.LocalEndPoint).Port;
            }

            try
            {
                using (UdpClient client = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
                using (BootpServer server = new BootpServer(leaseTime, IPAddress.Parse("169.254.1.1"), serverPort, ((IPEndPoint)client.Client.LocalEndPoint).Port))
                {
                    test(client, server, serverPort);
                }
            }
            finally
            {
                Settings.Default.BootpReplyAddress = string.Empty;
            }
        }
    }
}
