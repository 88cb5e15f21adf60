/*
 * Runs the firmware upload manager end to end against a simulated device network loaded from
 * TestDevices.xml. The constructor starts that network, builds the controller and manager, and
 * routes each manager event into a concurrent queue or counter. Each test calls Initialize, writes
 * .capfw files into the image folder, schedules uploads, and then polls those queues through Wait
 * and Latest until the expected event appears or a TimeoutException ends the test. Dispose tears
 * the manager down and stops the network so the next test starts with fresh devices. The "devices"
 * collection keeps xUnit from running these tests in parallel, because DeviceNetwork is static
 * shared state.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using Ixdalin.CAP.OCP.Data;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;
using OmneoHelpers.Tests;
using Stubs.Devices;
using Xunit;

namespace Upload.Tests
{
    /// <summary>The upload jobs, each through FirmwareUploadManager against the device stand-in (TestDevices.xml).</summary>
    [Collection("devices")]
    public class UploadManagerTests : IDisposable
    {
        /// <summary>
        /// Build output folder, where TestDevices.xml is looked up; other test classes in the
        /// assembly can read it because it is internal.
        /// </summary>
        internal static readonly string Dir = AppDomain.CurrentDomain.BaseDirectory;
        private readonly TestSettings m_settings = new TestSettings();
        private readonly FirmwareUploadManager m_manager;
        /// <summary>
        /// Event handlers can fire on threads other than the test thread, so each recorded event
        /// goes into a ConcurrentQueue that the test can poll while it is still being filled.
        /// </summary>
        private readonly ConcurrentQueue<PhysicalDevice> m_info = new ConcurrentQueue<PhysicalDevice>();
        private readonly ConcurrentQueue<LogicalDevice> m_logical = new ConcurrentQueue<LogicalDevice>();
        private readonly ConcurrentQueue<string> m_log = new ConcurrentQueue<string>();
        private readonly ConcurrentQueue<Tuple<OmneoComponent, FirmwareUploadStatus>> m_componentStatus = new ConcurrentQueue<Tuple<OmneoComponent, FirmwareUploadStatus>>();
        private readonly ConcurrentQueue<bool> m_inProgress = new ConcurrentQueue<bool>();
        private int m_progressEvents;

        public UploadManagerTests()
        {
            // The simulated network starts before the controller exists, so the devices are
            // already present when discovery runs.
            DeviceNetwork.Start(Path.Combine(Dir, "TestDevices.xml"));
            FirmwareUploadController controller = new FirmwareUploadController(m_settings.PluginFolders, new OmneoComponent[0], IPAddress.Loopback);
            m_manager = new FirmwareUploadManager(controller, null, m_settings.FailsafePaths, string.Empty);
            // Controller and manager each need the other, so the manager is attached to the
            // controller only after it has been constructed.
            controller.SetFirmwareUploadManager(m_manager);
            m_manager.DeviceInformationReceived += (s, e) => m_info.Enqueue(e.DiscoveredDevice);
            // Only additions are recorded, so a logical device stays in m_logical even after it
            // leaves the network.
            m_manager.LogicalDeviceDiscovered += (s, e) => { if (e.Added) m_logical.Enqueue(e.DiscoveredDevice); };
            m_manager.LogMessage += (s, e) => m_log.Enqueue(e.Message);
            m_manager.ComponentUploadStatus += (s, e) =>
            {
                // Status maps each device to its components' statuses; the nested loops flatten it
                // into (component, status) pairs, dropping which device each pair came from.
                foreach (var device in e.Status.Values)
                    foreach (var component in device) m_componentStatus.Enqueue(Tuple.Create(component.Key, component.Value));
            };
            // Only compared against zero, so the exact count does not matter.
            m_manager.ComponentUploadProgress += (s, e) => m_progressEvents++;
            // IsSet arrives as true when an upload run starts and false when it ends; Upload waits
            // for both in turn.
            m_manager.UploadInProgress += (s, e) => m_inProgress.Enqueue(e.IsSet);
        }

        public void Dispose()
        {
            // The manager is torn down before the network stops.
            m_manager.Teardown(true, true);
            DeviceNetwork.Stop();
        }

        /// <summary>The latest item that matches, waiting for it up to timeout ms.</summary>
        internal static T Latest<T>(ConcurrentQueue<T> items, Func<T, bool> match, int timeout = 30000) where T : class
        {
            T item = null;
            // Enumerating a ConcurrentQueue works on a snapshot, and Reverse makes FirstOrDefault
            // pick the newest match. The lambda stores that match in item, so the method never
            // returns null: it either returns a match or Wait throws.
            Wait(() => (item = items.Reverse().FirstOrDefault(match)) != null, timeout);
            return item;
        }

        internal static void Wait(Func<bool> condition, int timeout = 30000)
        {
            // Polls every 50 ms against the wall clock, so the default 30000 ms allows about 600
            // checks. The condition is checked at least once, even when timeout is zero.
            DateTime end = DateTime.Now.AddMilliseconds(timeout);
            while (!condition())
            {
                if (DateTime.Now > end) throw new TimeoutException("not seen in time");
                Thread.Sleep(50);
            }
        }

        private LogicalDevice Discovered(string name)
        {
            // A logical device is matched when any of its physical devices carries the given name.
            return Latest(m_logical, d => d.PhysicalDevices.Values.Any(p => p.DeviceName == name));
        }

        /// <summary>A signed .capfw file for the model with the given components (payload "VERSION x.y.z" lines).</summary>
        internal static string Capfw(string folder, ulong modelId, params Tuple<OcpComponent, byte[]>[] images)
        {
            // For model 101 this gives ModelName "Model101" and the file name "model101.capfw" in
            // the given folder.
            CapfwTestFile file = new CapfwTestFile { LeadingModelId = modelId, ModelName = "Model" + modelId };
            // Every image is declared as version "2.0.0", whatever version string its payload
            // carries.
            foreach (var image in images) file.AddImage((ushort)image.Item1, "2.0.0", image.Item2);
            return file.Write(Path.Combine(folder, "model" + modelId + ".capfw"));
        }

        internal static Tuple<OcpComponent, byte[]> Image(OcpComponent component, string version = "2.0.0")
        {
            // The payload is "VERSION ", the version, a space and the component's numeric value,
            // then a newline and 3000 'x' bytes of padding.
            return Tuple.Create(component, Encoding.ASCII.GetBytes("VERSION " + version + " " + (ushort)component + "\n" + new string('x', 3000)));
        }

        /// <summary>An RPM package as the OS component uploader expects it: lead, then "name-version-release" at offset 10.</summary>
        internal static Tuple<OcpComponent, byte[]> OsPackage(string nameAndVersion = "ownos-2.1.0-1")
        {
            // A 200-byte buffer, so the name starting at offset 10 must fit in 190 bytes; every
            // byte not written stays zero.
            byte[] data = new byte[200];
            new byte[] { 0xED, 0xAB, 0xEE, 0xDB, 3, 0 }.CopyTo(data, 0);
            Encoding.ASCII.GetBytes(nameAndVersion).CopyTo(data, 10);
            return Tuple.Create(OcpComponent.OperatingSystemComponent, data);
        }

        private void Upload(string name, string file)
        {
            // Throws TimeoutException if the device has not been discovered within 30 s.
            LogicalDevice device = Discovered(name);
            m_manager.ScheduleUpload(new ReadOnlyCollection<ulong>(new[] { device.LogicalDeviceId }), file);
            Wait(() => m_inProgress.Contains(true));
            // The end of a run may take up to 120 s.
            Wait(() => m_inProgress.Contains(false), 120000);
        }

        [Fact]
        public void DiscoversDevicesAndReadsTheirInformation()
        {
            m_manager.Initialize(m_settings, false);

            PhysicalDevice oca = Latest(m_info, d => d.DeviceName == "oca-dev-1");
            Assert.Equal(101u, oca.ModelId);
            Assert.Equal("001C44000101", oca.SerialNumber);
            Assert.Contains(oca.Versions, v => v.Major == 1 && v.Minor == 0);
            PhysicalDevice ocp = Latest(m_info, d => d.DeviceName == "ocp-dev-1");
            Assert.Equal(102u, ocp.ModelId);
            // A non-zero id shows that the OCP device was also grouped into a logical device.
            Assert.NotEqual(0ul, Discovered("ocp-dev-1").LogicalDeviceId);
        }

        [Fact]
        public void ListsTheFirmwareInTheImageFolders()
        {
            // The file is written before Initialize, and exactly one firmware entry is then
            // expected in total and for the model name.
            Capfw(m_settings.ImageFolder, 101, Image(OcpComponent.HostProcessor));
            m_manager.Initialize(m_settings, false);

            FirmwareImageFileInfo info = Assert.Single(m_manager.GetAvailableFirmware());
            Assert.Equal("Model101", info.ModelName);
            Assert.Equal(101ul, info.LeadingModelId);
            Assert.Single(m_manager.GetAvailableFirmware("Model101"));
        }

        [Fact]
        public void UploadsEachComponentKindToAnOcaDevice()
        {
            m_manager.Initialize(m_settings, false);
            string file = Capfw(m_settings.ImageFolder, 101, Image(OcpComponent.OCP_COMPONENT_FPGA), OsPackage(), Image(OcpComponent.AllDevicesViaHTTP));
            // Waits until oca-dev-1 has reported its information before the upload is scheduled.
            Latest(m_info, d => d.DeviceName == "oca-dev-1");

            Upload("oca-dev-1", file);

            foreach (OcpComponent component in new[] { OcpComponent.OCP_COMPONENT_FPGA, OcpComponent.OperatingSystemComponent, OcpComponent.AllDevicesViaHTTP })
            {
                // Tuple equality compares the values, so this matches a Finished report for the
                // component from any device.
                Assert.Contains(Tuple.Create((OmneoComponent)component, FirmwareUploadStatus.Finished), m_componentStatus);
            }
            Assert.True(m_progressEvents > 0);
            // Waits for a fresh information report that shows a major version 2, then checks that
            // the FPGA appears among the device's OCA components.
            Assert.Contains(Latest(m_info, d => d.DeviceName == "oca-dev-1" && d.Versions.Any(v => v.Major == 2)).Versions, v => v.Component == OcaComponentOf(OcpComponent.OCP_COMPONENT_FPGA));
        }

        [Fact]
        public void ChecksAnOsPackageNamedWithoutARelease()
        {
            m_manager.Initialize(m_settings, false);
            string file = Capfw(m_settings.ImageFolder, 101, OsPackage("ownos-2.1.0"));

            // The run is not awaited through UploadInProgress; the test only waits below for the
            // OS component to report Finished.
            m_manager.ScheduleUpload(new ReadOnlyCollection<ulong>(new[] { Discovered("oca-dev-1").LogicalDeviceId }), file);

            Latest(m_componentStatus, s => s.Item1 == (OmneoComponent)OcpComponent.OperatingSystemComponent && s.Item2 == FirmwareUploadStatus.Finished);
        }

        [Fact]
        public void UploadsTheHostProcessorToAnOcaDevice()
        {
            m_manager.Initialize(m_settings, false);
            string file = Capfw(m_settings.ImageFolder, 101, Image(OcpComponent.HostProcessor));

            Upload("oca-dev-1", file);

            Assert.Contains(Tuple.Create((OmneoComponent)OcpComponent.HostProcessor, FirmwareUploadStatus.Finished), m_componentStatus);
            // Reads the version back from the simulated device itself, not from the manager's
            // events.
            Assert.Equal("2.0.0", DeviceNetwork.Devices.First(d => d.Name == "oca-dev-1").GetVersion((ushort)OcpComponent.HostProcessor).ToString());
        }

        private static Oca.Occ.DataTypes.Management.OcaComponent OcaComponentOf(OcpComponent component)
        {
            // Converts through the shared ushort value, so both enums must use the same number for
            // a component.
            return (Oca.Occ.DataTypes.Management.OcaComponent)(ushort)component;
        }

        [Fact]
        public void UploadsEachComponentKindToAnOcpDevice()
        {
            m_manager.Initialize(m_settings, false);
            string file = Capfw(m_settings.ImageFolder, 102, Image(OcpComponent.HostProcessor), Image(OcpComponent.OCP_COMPONENT_APPLICATION_PROCESSOR), Image(OcpComponent.OCP_COMPONENT_FPGA), Image(OcpComponent.NetworkProcessor));

            Upload("ocp-dev-1", file);

            foreach (OcpComponent component in new[] { OcpComponent.HostProcessor, OcpComponent.OCP_COMPONENT_APPLICATION_PROCESSOR, OcpComponent.OCP_COMPONENT_FPGA, OcpComponent.NetworkProcessor })
            {
                Assert.Contains(Tuple.Create((OmneoComponent)component, FirmwareUploadStatus.Finished), m_componentStatus);
            }
            Assert.Equal("2.0.0", DeviceNetwork.Devices.First(d => d.Name == "ocp-dev-1").GetVersion((ushort)OcpComponent.OCP_COMPONENT_FPGA).ToString());
        }

        [Fact]
        public void RefusesAFileMadeForAnotherModel()
        {
            m_manager.Initialize(m_settings, false);
            // Model 999 is not the model of either test device, 101 or 102.
            string file = Capfw(m_settings.ImageFolder, 999, Image(OcpComponent.HostProcessor));
            LogicalDevice device = Discovered("oca-dev-1");

            m_manager.ScheduleUpload(new ReadOnlyCollection<ulong>(new[] { device.LogicalDeviceId }), file);

            // The refusal is identified by its log text together with the serial number of
            // oca-dev-1.
            Wait(() => m_log.Any(m => m.Contains("Not uploading to device") && m.Contains("001C44000101")));

            // a file whose image CRC is wrong is not scheduled at all
            CapfwTestFile wrong = new CapfwTestFile { LeadingModelId = 101, WrongCrc = true };
            wrong.AddImage((ushort)OcpComponent.HostProcessor, "2.0.0", new byte[100]);
            m_manager.ScheduleUpload(new ReadOnlyCollection<ulong>(new[] { device.LogicalDeviceId }), wrong.Write(Path.Combine(m_settings.ImageFolder, "wrong.capfw")));
            Wait(() => m_log.Any(m => m.StartsWith("Invalid capfw file detected")));
            // Neither file started an upload run, so no UploadInProgress event was raised at all.
            Assert.Empty(m_inProgress);
        }

        [Fact]
        public void ReportsADeviceLostDuringAnUpload()
        {
            m_manager.Initialize(m_settings, false);
            string file = Capfw(m_settings.ImageFolder, 102, Image(OcpComponent.HostProcessor));
            LogicalDevice device = Discovered("ocp-dev-1");
            // the device goes off the network once the uploader has connected to it
            m_manager.LogMessage += (s, e) =>
            {
                // Powers the device off as soon as the connect message is logged, so the transfer
                // itself cannot complete.
                if (e.Message.StartsWith("Connected to ocp-dev-1")) DeviceNetwork.Devices.First(d => d.Name == "ocp-dev-1").PowerOff();
            };

            m_manager.ScheduleUpload(new ReadOnlyCollection<ulong>(new[] { device.LogicalDeviceId }), file);
            // Only the end of the run is awaited, with 60 s allowed for the lost device to be
            // given up.
            Wait(() => m_inProgress.Contains(false), 60000);

            Assert.Contains(Tuple.Create((OmneoComponent)OcpComponent.HostProcessor, FirmwareUploadStatus.Failed), m_componentStatus);
        }

        [Fact]
        public void DetectsDevicesInFailsafeAndBootloaderMode()
        {
            ConcurrentQueue<string> failsafe = new ConcurrentQueue<string>();
            // Attached before Initialize so that a failsafe device found during startup is not
            // missed.
            m_manager.FailsafeDeviceDiscovered += (s, e) => failsafe.Enqueue(e.Name);
            m_manager.Initialize(m_settings, false);

            Assert.Equal("safe-dev-1", Latest(failsafe, n => true));
            PhysicalDevice boot = Latest(m_info, d => d.DeviceName == "ocp-boot-1");
            // The bootloader check is done by host name, and a device in normal mode must not be
            // reported.
            Assert.True(m_manager.IsDeviceInBootloader(boot.Hostname));
            Assert.False(m_manager.IsDeviceInBootloader(Latest(m_info, d => d.DeviceName == "ocp-dev-1").Hostname));
        }

        [Fact]
        public void KeepsAnInstalledOsPackageNewerThanOneWrittenWithALeadingZero()
        {
            m_manager.Initialize(m_settings, false);
            var device = DeviceNetwork.Devices.First(d => d.Name == "oca-dev-1");
            // The installed package is set to a version newer than the one in the file.
            device.SetPackageVersion("ownos", "2.9.0-1");

            m_manager.ScheduleUpload(new ReadOnlyCollection<ulong>(new[] { Discovered("oca-dev-1").LogicalDeviceId }), Capfw(m_settings.ImageFolder, 101, OsPackage("ownos-2.05.0-1")));
            // The OS component still reports Finished, yet the assertion below expects the
            // installed version to stay unchanged.
            Latest(m_componentStatus, s => s.Item1 == (OmneoComponent)OcpComponent.OperatingSystemComponent && s.Item2 == FirmwareUploadStatus.Finished);

            Assert.Equal("2.9.0-1", device.GetPackageVersion("ownos"));
        }
    }
}
