/*
 * Tests the routing-table helper that picks a private IPv4 subnet this machine's interfaces do not
 * use, and its check for the tool's own failsafe range.
 */
using System;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using Ixdalin.Windows.Native;
using Xunit;

namespace FirmwareUploadTool.Tests
{
    public class IPRoutingTableHelperTests
    {
        /// <summary>
        /// Follows the conflict rule the free-subnet test expects. A chosen 169 subnet clashes with
        /// any local address in the own failsafe range. A chosen 10, 172.16–31 or 192.168 subnet
        /// clashes with any local address in that same private block.
        /// </summary>
        static bool InUse(byte[] first, byte[] candidate)
        {
            return (first[0] == 169 && IPRoutingTableHelper.IsOwnFailsafeRange(new IPAddress(candidate)))
                || (first[0] == 10 && candidate[0] == 10)
                || (first[0] == 172 && candidate[0] == 172 && candidate[1] >= 16 && candidate[1] <= 31)
                || (first[0] == 192 && candidate[0] == 192 && candidate[1] == 168);
        }

        [Fact]
        public void FreeSubnetAvoidsTheRangesOfThisMachineAndKeepsTheHostPart()
        {
            // The host byte 42 must survive into the returned address, whatever subnet is chosen.
            var local = IPAddress.Parse("169.254.255.42");

            IPAddress first, mask;
            bool found = IPRoutingTableHelper.GetFreeIPv4PrivateSubnet(local, out first, out mask);

            // The result depends on the real interfaces of the machine running the test. The
            // expected mask is therefore derived from the chosen first octet: /24 for 169, /8 for
            // 10, /12 for 172 and /16 otherwise.
            var used = NetworkInterface.GetAllNetworkInterfaces()
                .SelectMany(n => n.GetIPProperties().UnicastAddresses)
                .Where(u => u.Address.AddressFamily == AddressFamily.InterNetwork)
                .Select(u => u.Address.GetAddressBytes()).ToList();
            Assert.True(found);
            Assert.Equal(42, first.GetAddressBytes()[3]);
            Assert.DoesNotContain(used, u => InUse(first.GetAddressBytes(), u));
            Assert.Equal(first.GetAddressBytes()[0] == 169 ? "255.255.255.0" : first.GetAddressBytes()[0] == 10 ? "255.0.0.0" : first.GetAddressBytes()[0] == 172 ? "255.240.0.0" : "255.255.0.0", mask.ToString());
        }

        [Fact]
        public void FreeSubnetNeedsALocalAddress()
        {
            IPAddress first, mask;
            Assert.False(IPRoutingTableHelper.GetFreeIPv4PrivateSubnet(null, out first, out mask));
            Assert.Null(first);
            Assert.Null(mask);
        }

        [Fact]
        public void OwnFailsafeRangeIsOnly169_254_255()
        {
            Assert.True(IPRoutingTableHelper.IsOwnFailsafeRange(IPAddress.Parse("169.254.255.1")));
            Assert.False(IPRoutingTableHelper.IsOwnFailsafeRange(IPAddress.Parse("169.254.254.1")));
            Assert.Throws<ArgumentNullException>(() => IPRoutingTableHelper.IsOwnFailsafeRange(null));
            Assert.Throws<ArgumentOutOfRangeException>(() => IPRoutingTableHelper.IsOwnFailsafeRange(IPAddress.IPv6Loopback));
        }
    }
}
