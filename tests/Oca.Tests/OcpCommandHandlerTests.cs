/*
 * Drives a complete host processor image update through the OCP command handler and proxies,
 * against the devices started from TestDevices.xml. The update spans three sessions. Beginning the
 * update makes the device drop the connection. Image data is then added and verified in a new
 * session, and ending the update drops that connection too. A third session reads the component
 * versions. Asynchronous calls return a handle; the ResponseReceived handler records each handle
 * in a shared list and pulses the list's monitor, which WaitFor waits on.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading;
using Ixdalin.CAP.OCP;
using Ixdalin.CAP.OCP.Data;
using Ixdalin.CAP.OCP.Proxies;
using Stubs.Devices;
using Xunit;

namespace Oca.Tests
{
    /// <summary>
    /// Tests in the same xUnit collection do not run in parallel, so they never share the device
    /// network at the same time.
    /// </summary>
    [Collection("devices")]
    public class OcpCommandHandlerTests
    {
        public OcpCommandHandlerTests()
        {
            // Runs before each test. The 10 ms restart and update delays let the reconnect loops
            // below finish quickly.
            DeviceNetwork.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestDevices.xml"));
            StandInDevice.RestartMilliseconds = 10;
            StandInDevice.UpdateMilliseconds = 10;
        }

        [Fact]
        public void HostProcessorImageUpdateThroughTheProxiesStoresTheImageAndReportsItsVersion()
        {
            // The controller is a shared instance, and the finally block shuts it down again.
            var controller = OcpCommandHandlerController.Instance;
            ((OcpCommandHandler)controller).Initialize(4096);
            var responses = new List<uint>();
            var lost = new ManualResetEventSlim();
            // The handler takes the lock and calls PulseAll, so a WaitFor blocked on the same list
            // wakes when a handle arrives.
            EventHandler<ResponseReceivedEventArgs> onResponse = (s, e) => { lock (responses) { responses.Add(e.Handle); Monitor.PulseAll(responses); } };
            EventHandler<ConnectionLostEventArgs> onLost = (s, e) => lost.Set();
            controller.ResponseReceived += onResponse;
            controller.ConnectionLost += onLost;
            try
            {
                SessionID session = controller.Connect("cap-test", 9470, false, false, null);
                Assert.True(SessionID.INVALID != session);
                // The image text begins "VERSION 1.2.3". The device later reports this as
                // "1.02.0003", as the final check expects.
                byte[] image = Encoding.ASCII.GetBytes("VERSION 1.2.3\nhost processor image");
                var states = new List<OcpDeviceState>();
                using (var device = new OcpDeviceManagerProxy(session, true))
                using (var firmware = new OcpFirmwareManagerProxy(session, false))
                {
                    device.StateChanged += (s, e) => { lock (states) states.Add(e.State); };
                    // Beginning the update sets the state to Updating and is followed by a lost
                    // connection within five seconds.
                    Assert.Equal(OcpStatus.OK, firmware.BeginHostProcessorImageUpdate());
                }
                Assert.True(lost.Wait(5000));
                Assert.Contains(OcpDeviceState.Updating, states);
                // Reset so the next Wait sees only the next connection loss, not this one.
                lost.Reset();

                session = Reconnect(controller);
                using (var firmware = new OcpFirmwareManagerProxy(session, false))
                {
                    uint handle;
                    // Each Begin call returns a handle. Its End call is made only after that
                    // handle's response has arrived.
                    Assert.True(firmware.BeginAddHostProcessorImageData(0, image, out handle));
                    WaitFor(responses, handle);
                    Assert.Equal(OcpStatus.OK, firmware.EndAddHostProcessorImageData(handle));
                    // The CRC passed for verification is computed by StandInDevice.Crc over the
                    // same bytes that were sent.
                    Assert.True(firmware.BeginVerifyHostProcessorImage(StandInDevice.Crc(image), out handle));
                    WaitFor(responses, handle);
                    Assert.Equal(OcpStatus.OK, firmware.EndVerifyHostProcessorImage(handle));
                    Assert.True(firmware.EndHostProcessorImageUpdate());
                }
                Assert.True(lost.Wait(5000));
                // Ending the update drops the connection, so the old session id is no longer
                // valid.
                Assert.False(controller.IsSessionIDValid(session));

                session = Reconnect(controller);
                using (var firmware = new OcpFirmwareManagerProxy(session))
                {
                    System.Collections.ObjectModel.ReadOnlyCollection<OcpVersion> versions;
                    Assert.Equal(OcpStatus.OK, firmware.GetComponentVersions(out versions));
                    Assert.Contains(versions, v => v.Component == OcpComponent.HostProcessor && v.Version == "1.02.0003");
                }
                controller.Disconnect(session);
            }
            finally
            {
                controller.ResponseReceived -= onResponse;
                controller.ConnectionLost -= onLost;
                // Removing the handlers and shutting down the shared controller keeps this test's
                // subscriptions and sessions out of later tests.
                controller.Shutdown();
            }
        }

        private static SessionID Reconnect(OcpCommandHandlerController controller)
        {
            // Retries Connect every 10 ms for up to five seconds while the device comes back. The
            // assert fails if no valid session was obtained in that time.
            DateTime end = DateTime.Now.AddSeconds(5);
            SessionID session;
            while (SessionID.INVALID == (session = controller.Connect("cap-test", 9470, false, false, null)) && DateTime.Now < end)
            {
                Thread.Sleep(10);
            }
            Assert.True(SessionID.INVALID != session);
            return session;
        }

        private static void WaitFor(List<uint> responses, uint handle)
        {
            lock (responses)
            {
                // Monitor.Wait releases the lock for up to 100 ms so the response handler can add
                // handles. The loop then rechecks both the list and the deadline.
                DateTime end = DateTime.Now.AddSeconds(5);
                while (!responses.Contains(handle) && DateTime.Now < end) Monitor.Wait(responses, 100);
                Assert.Contains(handle, responses);
            }
        }
    }
}
