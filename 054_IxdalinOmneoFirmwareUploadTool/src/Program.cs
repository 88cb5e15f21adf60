/*
 * Entry point that turns the arguments into an upload run and returns its exit code. A parse
 * failure prints the usage text with the usable interfaces and returns -1. Otherwise the user
 * settings get the interface index, secure flag and PSK identity, and the chosen interface's IPv4
 * address and DNS suffix are looked up. The upload controller and manager are then wired to each
 * other, and FirmwareUploaderConsole.UploadFirmware supplies the result, which is 0 on full
 * success.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using Ixdalin.CAP.OCP;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;
using Ixdalin.Omneo.HostInterface.Interfaces;
using Ixdalin.Omneo.Interfaces;

namespace Ixdalin.Omneo.FirmwareUploadTool
{
    static class Program
    {
        /// <summary>
        /// Built when the class is first used, with the running executable's path in place of {0}.
        /// </summary>
        private static string HELPTEXT = String.Format(CultureInfo.InvariantCulture, "\n\rSingle model usage:\r\n\t{0} /firmware CAPFWFILE /devices DEVICENAME1,..,DEVICENAMEn /interface INTERFACEID", Process.GetCurrentProcess().MainModule.FileName );
        private static string HELPTEXT2 = String.Format(CultureInfo.InvariantCulture, "\n\rFor multiple models use (all CAPFW files must be in the same folder):\r\n\t{0} /firmware0 CAPFWFILE /devices0 DEVICENAME1,..,DEVICENAMEn /firmware1 CAPFWFILE2 /devices1 DEVICENAME2,..,DEVICENAME2n /interface INTERFACEID", Process.GetCurrentProcess().MainModule.FileName );

        static int Main(string[] args)
        {
            ConsoleCommandLineOptions options = ConsoleCommandLineOptions.Parse(args);
            if (null == options)
            {
                PrintUsage();
                return -1;
            }

            UserSettingsAccess userSettings = new UserSettingsAccess();
            userSettings.Load();
            userSettings.NetworkInterfaceIndex = (int)options.InterfaceIndex;
            userSettings.UseSecureConnection = options.Secure;
            userSettings.SelectedIdentityUI = UserSettings.DEFAULT_PSK_ID_EXTERNAL; // the identity UploadFirmware stores the PSK under

            // The local address and DNS suffix of the interface given by its IPv4 index, as PrintUsage lists it.
            IPAddress localAddress = IPAddress.Loopback;
            string dnsSuffix = string.Empty;
            // When no interface matches, the loopback address and empty suffix remain; when
            // several match, the last one wins. First throws InvalidOperationException if the
            // matching interface has no IPv4 unicast address.
            foreach (NetworkInterface ni in NetworkInterface.GetAllNetworkInterfaces())
            {
                IPInterfaceProperties ip = ni.GetIPProperties();
                if (ni.Supports(NetworkInterfaceComponent.IPv4) && ip.GetIPv4Properties().Index == options.InterfaceIndex)
                {
                    dnsSuffix = ip.DnsSuffix;
                    localAddress = ip.UnicastAddresses.First(a => AddressFamily.InterNetwork == a.Address.AddressFamily).Address;
                }
            }

            // As the GUI's FirmwareUploadFactory creates them; the console runs no fail-safe updater.
            FirmwareUploadController uploadController = new FirmwareUploadController(userSettings.PluginFolders,
                new[] { OmneoComponent.Application, OmneoComponent.Bootloader, OmneoComponent.DSP, OmneoComponent.DSPBootloader, OmneoComponent.Fabric }, localAddress);
            FirmwareUploadManager uploadManager = new FirmwareUploadManager(uploadController, null, userSettings.FailsafePaths, dnsSuffix);
            // The controller and manager reference each other, so the controller receives the
            // manager only after both exist.
            uploadController.SetFirmwareUploadManager(uploadManager);

            // Disposal runs after UploadFirmware has returned its code, releasing the console's
            // wait events.
            using (FirmwareUploaderConsole uploader = new FirmwareUploaderConsole(userSettings, uploadManager, options.CapFWFileToDeviceNames))
            {
                return uploader.UploadFirmware(OmneoHostInterface.DefaultPskIdentity);
            }
        }

        private static void PrintUsage()
        {
            Console.WriteLine(HELPTEXT);
            Console.WriteLine(HELPTEXT2);
            Console.WriteLine("\n\rAvailable interfaces:");
            // Lists only interfaces that are up, not loopback, and IPv4-capable. The first column
            // is the index /interface expects, followed by the DNS suffix (or "local") and the
            // description.
            foreach (NetworkInterface ni in NetworkInterface.GetAllNetworkInterfaces())
            {
                if ((OperationalStatus.Up == ni.OperationalStatus) &&
                    (NetworkInterfaceType.Loopback != ni.NetworkInterfaceType) &&
                    ni.Supports(NetworkInterfaceComponent.IPv4))
                {
                    IPInterfaceProperties ip = ni.GetIPProperties();
                    IPv4InterfaceProperties ipv4 = null;
                    if (null != ip)
                    {
                        ipv4 = ip.GetIPv4Properties();
                    }
                    if (null != ipv4)
                    {
                        Console.WriteLine("  {0} \"{1}\" \"{2}\"", ipv4.Index, (String.IsNullOrEmpty(ip.DnsSuffix)) ? "local" : ip.DnsSuffix, ni.Description);
                    }
                }
            }
        }
    }
}
