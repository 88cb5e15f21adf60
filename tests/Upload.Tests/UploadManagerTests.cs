using System;
using System.Collections.Concurrent;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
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
        private readonly BlockingCollection<string> m_log = new BlockingCollection<string>();

        public UploadManagerTests()
        {
            DeviceNetwork.Start(Path.Combine(Dir, "TestDevices.xml"));
            FirmwareUploadController controller = new FirmwareUploadController(m_settings.PluginFolders, new OmneoComponent[0], IPAddress.Loopback);
            m_manager = new FirmwareUploadManager(controller, null, m_settings.FailsafePaths, string.Empty);
            controller.SetFirmwareUploadManager(m_manager);
            m_manager.DeviceInformationReceived += (s, e) => m_info.Add(e.DiscoveredDevice);
            m_manager.LogMessage += (s, e) => m_log.Add(e.Message);
        }

        public void Dispose()
        {
            m_manager.Teardown(true, true);
            DeviceNetwork.Stop();
        }

        /// <summary>Next device information of the named device (within 30 s).</summary>
        private PhysicalDevice InfoOf(string name)
        {
            PhysicalDevice device;
            while (m_info.TryTake(out device, 30000))
            {
                if (device.DeviceName == name) return device;
            }
            throw new TimeoutException("no device information of " + name);
        }

        private void WaitForLog(string text)
        {
            string message;
            while (m_log.TryTake(out message, 60000))
            {
                if (message.Contains(text)) return;
            }
            throw new TimeoutException("no log message " + text);
        }

        [Fact]
        public void DiscoversDevicesAndReadsTheirInformation()
        {
            m_manager.Initialize(m_settings, false);

            PhysicalDevice oca = InfoOf("oca-dev-1");
            Assert.Equal(101u, oca.ModelId);
            Assert.Equal("001C44000101", oca.SerialNumber);
            Assert.Contains(oca.Versions, v => v.Major == 1 && v.Minor == 0);
            Assert.NotEqual(0ul, m_manager.GetLogicalDeviceId(m_manager.GetPhysicalDeviceIdByHostName(oca.Hostname)));
        }
    }
}
