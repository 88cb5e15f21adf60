using System;
using System.IO;
using System.Linq;
using System.Net;
using Ixdalin.CAP.OCP.Data;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.FirmwareUploadTool;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;
using Ixdalin.Omneo.HostInterface.Interfaces;
using Stubs.Devices;
using Xunit;

namespace Upload.Tests
{
    /// <summary>The console tool's jobs, through its own classes (ConsoleCommandLineOptions, FirmwareUploaderConsole).</summary>
    [Collection("devices")]
    public class ConsoleTests : IDisposable
    {
        private readonly TestSettings m_settings = new TestSettings();

        public ConsoleTests()
        {
            DeviceNetwork.Start(Path.Combine(UploadManagerTests.Dir, "TestDevices.xml"));
            // an update lasts longer than the engine's 1 s status interval, so the console sees the upload start
            StandInDevice.UpdateMilliseconds = 1500;
        }

        public void Dispose()
        {
            StandInDevice.UpdateMilliseconds = 500;
            DeviceNetwork.Stop();
        }

        /// <summary>Parses the arguments and runs the upload as Program.Main does, with the test settings.</summary>
        private int Run(params string[] args)
        {
            ConsoleCommandLineOptions options = ConsoleCommandLineOptions.Parse(args);
            Assert.NotNull(options);
            m_settings.UseSecureConnection = options.Secure;
            m_settings.SelectedIdentity = OmneoHostInterface.DefaultPskIdentity;
            FirmwareUploadController controller = new FirmwareUploadController(m_settings.PluginFolders, new OmneoComponent[0], IPAddress.Loopback);
            FirmwareUploadManager manager = new FirmwareUploadManager(controller, null, m_settings.FailsafePaths, string.Empty);
            controller.SetFirmwareUploadManager(manager);
            using (FirmwareUploaderConsole uploader = new FirmwareUploaderConsole(m_settings, manager, options.CapFWFileToDeviceNames))
            {
                return uploader.UploadFirmware(OmneoHostInterface.DefaultPskIdentity);
            }
        }

        private string File(ulong modelId, OcpComponent component = OcpComponent.HostProcessor)
        {
            return UploadManagerTests.Capfw(m_settings.ImageFolder, modelId, UploadManagerTests.Image(component, "3.0.0"));
        }

        [Fact]
        public void UploadsOneFileToTheNamedDevices()
        {
            Assert.Equal(0, Run("/firmware", File(102), "/devices", "ocp-dev-1", "/interface", "1"));
            Assert.Equal("3.0.0", DeviceNetwork.Devices.First(d => d.Name == "ocp-dev-1").GetVersion((ushort)OcpComponent.HostProcessor).ToString());
        }

        [Fact]
        public void UploadsSeveralModelsFiles()
        {
            Assert.Equal(0, Run("/firmware0", File(101, OcpComponent.OCP_COMPONENT_FPGA), "/devices0", "oca-dev-1", "/f1", File(102), "/d1", "ocp-dev-1", "/i", "1"));
            Assert.Equal("3.0.0", DeviceNetwork.Devices.First(d => d.Name == "oca-dev-1").GetVersion((ushort)OcpComponent.OCP_COMPONENT_FPGA).ToString());
            Assert.Equal("3.0.0", DeviceNetwork.Devices.First(d => d.Name == "ocp-dev-1").GetVersion((ushort)OcpComponent.HostProcessor).ToString());
        }

        [Fact]
        public void ConnectsSecurelyWithThePreSharedKey()
        {
            Assert.Equal(0, Run("/firmware", File(105, OcpComponent.OCP_COMPONENT_FPGA), "/devices", "oca-sec-1", "/secure", "true"));
            Assert.Equal("3.0.0", DeviceNetwork.Devices.First(d => d.Name == "oca-sec-1").GetVersion((ushort)OcpComponent.OCP_COMPONENT_FPGA).ToString());
        }

        [Fact]
        public void FailsForADeviceThatIsNeverFound()
        {
            Assert.Equal(-1, Run("/firmware", File(102), "/devices", "ocp-dev-1,nowhere-1"));
        }

        [Fact]
        public void RefusesABadCommandLine()
        {
            string file = File(102);
            Assert.Null(ConsoleCommandLineOptions.Parse(new[] { "/firmware", Path.Combine(m_settings.ImageFolder, "missing.capfw"), "/devices", "ocp-dev-1" }));
            Assert.Null(ConsoleCommandLineOptions.Parse(new[] { "/firmware", file, "/devices" }));
            Assert.Null(ConsoleCommandLineOptions.Parse(new[] { "/firmware", file, "/devices", "ocp-dev-1,,oca-dev-1" }));
            Assert.Null(ConsoleCommandLineOptions.Parse(new[] { "/firmware", file }));
        }
    }
}
