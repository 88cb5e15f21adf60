using System;
using System.Collections.Concurrent;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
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
        internal static readonly string Dir = Path.GetDirectoryName(typeof(UploadManagerTests).Assembly.Location);
        private readonly TestSettings m_settings = new TestSettings();
        private readonly FirmwareUploadManager m_manager;
        private readonly BlockingCollection<PhysicalDevice> m_info = new BlockingCollection<PhysicalDevice>();
        private readonly BlockingCollection<LogicalDevice> m_logical = new BlockingCollection<LogicalDevice>();
        private readonly BlockingCollection<string> m_log = new BlockingCollection<string>();
        private readonly ConcurrentQueue<Tuple<OmneoComponent, FirmwareUploadStatus>> m_componentStatus = new ConcurrentQueue<Tuple<OmneoComponent, FirmwareUploadStatus>>();
        private readonly BlockingCollection<bool> m_inProgress = new BlockingCollection<bool>();
        private int m_progressEvents;

        public UploadManagerTests()
        {
            DeviceNetwork.Start(Path.Combine(Dir, "TestDevices.xml"));
            FirmwareUploadController controller = new FirmwareUploadController(m_settings.PluginFolders, new OmneoComponent[0], IPAddress.Loopback);
            m_manager = new FirmwareUploadManager(controller, null, m_settings.FailsafePaths, string.Empty);
            controller.SetFirmwareUploadManager(m_manager);
            m_manager.DeviceInformationReceived += (s, e) => m_info.Add(e.DiscoveredDevice);
            m_manager.LogicalDeviceDiscovered += (s, e) => { if (e.Added) m_logical.Add(e.DiscoveredDevice); };
            m_manager.LogMessage += (s, e) => m_log.Add(e.Message);
            m_manager.ComponentUploadStatus += (s, e) =>
            {
                foreach (var device in e.Status.Values)
                    foreach (var component in device) m_componentStatus.Enqueue(Tuple.Create(component.Key, component.Value));
            };
            m_manager.ComponentUploadProgress += (s, e) => m_progressEvents++;
            m_manager.UploadInProgress += (s, e) => m_inProgress.Add(e.IsSet);
        }

        public void Dispose()
        {
            m_manager.Teardown(true, true);
            DeviceNetwork.Stop();
        }

        private static T Next<T>(BlockingCollection<T> items, Func<T, bool> match, int timeout = 30000)
        {
            T item;
            while (items.TryTake(out item, timeout))
            {
                if (match(item)) return item;
            }
            throw new TimeoutException("not seen in time");
        }

        private LogicalDevice Discovered(string name)
        {
            return Next(m_logical, d => d.PhysicalDevices.Values.Any(p => p.DeviceName == name));
        }

        /// <summary>A signed .capfw file for the model with the given components (payload "VERSION x.y.z" lines).</summary>
        internal static string Capfw(string folder, ulong modelId, params Tuple<OcpComponent, byte[]>[] images)
        {
            CapfwTestFile file = new CapfwTestFile { LeadingModelId = modelId, ModelName = "Model" + modelId };
            foreach (var image in images) file.AddImage((ushort)image.Item1, "2.0.0", image.Item2);
            return file.Write(Path.Combine(folder, "model" + modelId + ".capfw"));
        }

        internal static Tuple<OcpComponent, byte[]> Image(OcpComponent component, string version = "2.0.0")
        {
            return Tuple.Create(component, Encoding.ASCII.GetBytes("VERSION " + version + " " + (ushort)component + "\n" + new string('x', 3000)));
        }

        /// <summary>An RPM package as the OS component uploader expects it: lead, then "name-version-release" at offset 10.</summary>
        private static Tuple<OcpComponent, byte[]> OsPackage()
        {
            byte[] data = new byte[200];
            new byte[] { 0xED, 0xAB, 0xEE, 0xDB, 3, 0 }.CopyTo(data, 0);
            Encoding.ASCII.GetBytes("ownos-2.1.0-1").CopyTo(data, 10);
            return Tuple.Create(OcpComponent.OperatingSystemComponent, data);
        }

        private void Upload(string name, string file)
        {
            LogicalDevice device = Discovered(name);
            m_manager.ScheduleUpload(new ReadOnlyCollection<ulong>(new[] { device.LogicalDeviceId }), file);
            Assert.True(Next(m_inProgress, b => b));
            Next(m_inProgress, b => !b, 120000);
        }

        [Fact]
        public void DiscoversDevicesAndReadsTheirInformation()
        {
            m_manager.Initialize(m_settings, false);

            PhysicalDevice oca = Next(m_info, d => d.DeviceName == "oca-dev-1");
            Assert.Equal(101u, oca.ModelId);
            Assert.Equal("001C44000101", oca.SerialNumber);
            Assert.Contains(oca.Versions, v => v.Major == 1 && v.Minor == 0);
            PhysicalDevice ocp = Next(m_info, d => d.DeviceName == "ocp-dev-1");
            Assert.Equal(102u, ocp.ModelId);
            Assert.NotEqual(0ul, Discovered("ocp-dev-1").LogicalDeviceId);
        }

        [Fact]
        public void ListsTheFirmwareInTheImageFolders()
        {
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
            string file = Capfw(m_settings.ImageFolder, 101, Image(OcpComponent.HostProcessor), OsPackage(), Image(OcpComponent.OCP_COMPONENT_FPGA), Image(OcpComponent.OCP_COMPONENT_MCU), Image(OcpComponent.AllDevicesViaHTTP));
            Next(m_info, d => d.DeviceName == "oca-dev-1");

            Upload("oca-dev-1", file);

            foreach (OcpComponent component in new[] { OcpComponent.HostProcessor, OcpComponent.OperatingSystemComponent, OcpComponent.OCP_COMPONENT_FPGA, OcpComponent.OCP_COMPONENT_MCU, OcpComponent.AllDevicesViaHTTP })
            {
                Assert.Contains(Tuple.Create((OmneoComponent)component, FirmwareUploadStatus.Finished), m_componentStatus);
            }
            Assert.True(m_progressEvents > 0);
            StandInDevice device = DeviceNetwork.Devices.First(d => d.Name == "oca-dev-1");
            Assert.Equal("2.0.0", device.GetVersion((ushort)OcpComponent.HostProcessor).ToString());
            Assert.Contains(Next(m_info, d => d.DeviceName == "oca-dev-1").Versions, v => v.Component == (OcaComponentOf(OcpComponent.HostProcessor)) && v.Major == 2);
        }

        private static Oca.Occ.DataTypes.Management.OcaComponent OcaComponentOf(OcpComponent component)
        {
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
            string file = Capfw(m_settings.ImageFolder, 999, Image(OcpComponent.HostProcessor));
            LogicalDevice device = Discovered("oca-dev-1");

            m_manager.ScheduleUpload(new ReadOnlyCollection<ulong>(new[] { device.LogicalDeviceId }), file);

            Next(m_log, m => m.Contains("Not uploading to device") && m.Contains("001C44000101"));
            Assert.Empty(m_inProgress);
        }

        [Fact]
        public void ReportsADeviceLostDuringAnUpload()
        {
            m_manager.Initialize(m_settings, false);
            string file = Capfw(m_settings.ImageFolder, 102, Image(OcpComponent.HostProcessor));
            LogicalDevice device = Discovered("ocp-dev-1");
            m_manager.ComponentUploadProgress += (s, e) => DeviceNetwork.Devices.First(d => d.Name == "ocp-dev-1").PowerOff();

            m_manager.ScheduleUpload(new ReadOnlyCollection<ulong>(new[] { device.LogicalDeviceId }), file);
            Next(m_inProgress, b => !b, 120000);

            Assert.Contains(Tuple.Create((OmneoComponent)OcpComponent.HostProcessor, FirmwareUploadStatus.Failed), m_componentStatus);
        }

        [Fact]
        public void DetectsDevicesInFailsafeAndBootloaderMode()
        {
            BlockingCollection<string> failsafe = new BlockingCollection<string>();
            m_manager.FailsafeDeviceDiscovered += (s, e) => failsafe.Add(e.Name);
            m_manager.Initialize(m_settings, false);

            Assert.Equal("safe-dev-1", Next(failsafe, n => true));
            PhysicalDevice boot = Next(m_info, d => d.DeviceName == "ocp-boot-1");
            Assert.True(m_manager.IsDeviceInBootloader(boot.Hostname));
            Assert.False(m_manager.IsDeviceInBootloader(Next(m_info, d => d.DeviceName == "ocp-dev-1").Hostname));
        }
    }
}
