// Stand-in for the TFTP client of an OMNEO device: the device pulls a file (RFC 1350 read request, octet mode)
// from the TFTP server whose endpoint the update command names.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace Stubs.Devices
{
    /// <summary>
    /// Sends one octet-mode read request, then acknowledges every DATA packet, appends each block
    /// once and in order, and returns the bytes after a block under 512 bytes; an ERROR, a short
    /// packet or a timeout gives null.
    /// </summary>
    public static class TftpClient
    {
        public static int TimeoutMilliseconds = 5000;

        /// <summary>The file's bytes, or null on a TFTP error or timeout.</summary>
        public static byte[] Get(string host, ushort port, string fileName)
        {
            IPAddress address;
            if (!IPAddress.TryParse(host, out address)) address = IPAddress.Loopback;
            using (var udp = new UdpClient(new IPEndPoint(address.AddressFamily == AddressFamily.InterNetworkV6 ? IPAddress.IPv6Loopback : IPAddress.Loopback, 0)))
            using (var data = new MemoryStream())
            {
                udp.Client.ReceiveTimeout = TimeoutMilliseconds;
                var request = new MemoryStream();
                request.WriteByte(0); request.WriteByte(1);
                byte[] name = Encoding.ASCII.GetBytes(fileName);
                request.Write(name, 0, name.Length); request.WriteByte(0);
                byte[] mode = Encoding.ASCII.GetBytes("octet");
                request.Write(mode, 0, mode.Length); request.WriteByte(0);
                udp.Send(request.ToArray(), (int)request.Length, new IPEndPoint(address, port));
                ushort expected = 1;
                try
                {
                    while (true)
                    {
                        IPEndPoint from = null;
                        byte[] packet = udp.Receive(ref from);
                        if (packet.Length < 4) return null;
                        int opcode = (packet[0] << 8) | packet[1];
                        if (opcode != 3) return null; // ERROR or unexpected
                        ushort block = (ushort)((packet[2] << 8) | packet[3]);
                        if (block == expected)
                        {
                            data.Write(packet, 4, packet.Length - 4);
                            expected++;
                        }
                        udp.Send(new byte[] { 0, 4, packet[2], packet[3] }, 4, from);
                        if (block == (ushort)(expected - 1) && packet.Length - 4 < 512) return data.ToArray();
                    }
                }
                catch (SocketException)
                {
                    return null;
                }
            }
        }
    }
}
