using System.IO;
using System.Linq;
using Ixdalin.Omneo;
using Ixdalin.Omneo.DataTypes;
using Oca.HostInterface.Interfaces;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.Management;
using Oca.Ocf;
using Oca.Ocp1;
using Stubs.Devices;
using Xunit;

namespace Omneo.Tests
{
    public class OmneoFirmwareManagerProxyTests
    {
        [Fact]
        public void OperatingSystemUploadCommandsReachTheDevice()
        {
            string list = Path.GetTempFileName();
            File.WriteAllText(list, "<Devices><Device Name=\"omneo-os-test\" Protocol=\"OCA\" RegistrationType=\"_oca._tcp.\" Port=\"65101\" " +
                "ManufacturerCode=\"001C44\" ModelId=\"1\" Serial=\"S1\"><Component Id=\"1\" Version=\"1.0.0\" /></Device></Devices>");
            DeviceNetwork.Start(list);
            StandInDevice device = DeviceNetwork.Devices.Single();
            OcaSessionID session = OcaCommandHandlerController.Instance.Connect(new OcaONo(1),
                new Ocp1ConnectParameters(new OcaString("omneo-os-test"), 65101, SocketNetworkProtocolType.TCP, null, new OcaString("omneo-os-test"), false, new OcaString(string.Empty)));
            try
            {
                using (var proxy = new OmneoFirmwareManagerProxy(session))
                {
                    device.SetPackageVersion("omneo-os", "1:2.0-3");
                    OcaString version;
                    Assert.Equal(OcaStatus.OK, proxy.GetOperatingSystemComponentVersion(new OcaString("omneo-os"), out version));
                    Assert.Equal("1:2.0-3", version.Value);
                    Assert.NotEqual(OcaStatus.OK, proxy.GetOperatingSystemComponentVersion(new OcaString("not-installed"), out version));
                    Assert.Null(version);

                    byte[] image = { 1, 2, 3, 4, 5 };
                    Assert.Equal(OcaStatus.OK, proxy.BeginActiveImageUpdate(OcaComponent.MainApplication));
                    device.AddImageData(1, image);
                    Assert.NotEqual(OcaStatus.OK, proxy.VerifyImage(new OmneoCrc(StandInDevice.Crc(image) ^ 1u)));
                    Assert.Equal(OcaStatus.OK, proxy.VerifyImage(new OmneoCrc(StandInDevice.Crc(image))));
                    device.AbortImageUpdate();
                }
            }
            finally
            {
                OcaCommandHandlerController.Instance.Disconnect(session);
                DeviceNetwork.Stop();
                File.Delete(list);
            }
        }
    }
}
