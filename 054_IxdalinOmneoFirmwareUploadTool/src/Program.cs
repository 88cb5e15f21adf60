using System;
using System.Diagnostics;
using System.Globalization;
using System.Net.NetworkInformation;
using Ixdalin.CAP.OCP;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;
using Ixdalin.Omneo.HostInterface.Interfaces;
using Ixdalin.Omneo.Interfaces;

namespace Ixdalin.Omneo.FirmwareUploadTool
{
    static class Program
    {
        /// <summary>
        /// The usage text holds the full executable path, resolved once when the class initializes.
        /// </summary>
        private static string HELPTEXT = String.Format(CultureInfo.InvariantCulture, "\n\rSingle model usage:\r\n\t{0} /firmware CAPFWFILE /devices DEVICENAME1,..,DEVICENAMEn /interface INTERFACEID", Process.GetCurrentProcess().MainModule.FileName );
        private static string HELPTEXT2 = String.Format(CultureInfo.InvariantCulture, "\n\rFor multiple models use (all CAPFW files must be in the same folder):\r\n\t{0} /firmware0 CAPFWFILE /devices0 DEVICENAME1,..,DEVICENAMEn /firmware1 CAPFWFILE2 /devices1 DEVICENAME2,..,DEVICENAME2n /interface INTERFACEID", Process.GetCurrentProcess().MainModule.FileName );

        private static void PrintUsage()
        {
            Console.WriteLine(HELPTEXT);
            Console.WriteLine(HELPTEXT2);
            Console.WriteLine("\n\rAvailable interfaces:");
            // Lists only IPv4 interfaces that are up and not loopback. The index shown is the IPv4
            // index that the /interface option expects.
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
                        // An empty DNS suffix is shown as "local".
                        Console.WriteLine("  {0} \"{1}\" \"{2}\"", ipv4.Index, (String.IsNullOrEmpty(ip.DnsSuffix)) ? "local" : ip.DnsSuffix, ni.Description);
                    }
                }
            }
        }
    }
}
