using System;
using System.IO;
using System.Net;

namespace Ixdalin.Omneo.Helpers.Bootp
{
    /// <summary>
    /// Allows for the client to request a specific IP address.
    /// </summary>
    /// <remarks>The server may or may not grant that request.</remarks>
    public sealed class BootpRequestedIPAddressOption : BootpLengthOption
    {
        private IPAddress m_address;

        /// <summary>
        /// Gets the client-requested IP address.
        /// </summary>
        public IPAddress RequestedAddress
        {
            get { return m_address; }
        }

        internal BootpRequestedIPAddressOption()
            :
            base(OptionId.RequestedIPAddress)
        {
        }

        /// <summary>
        /// Constructs a new requested IP address option.
        /// </summary>
        /// <param name="address">The IP address requested.</param>
        public BootpRequestedIPAddressOption(IPAddress address)
            :
            base(OptionId.RequestedIPAddress, 4)
        {
            // Only IPv4 is accepted because the option length is fixed at four bytes.
            if (address.AddressFamily != System.Net.Sockets.AddressFamily.InterNetwork)
            {
                throw new ArgumentException("Only IPv4 addresses are allowed", "address");
            }
            m_address = address;
        }

        internal override void Unmarshal(BinaryReader r)
        {
            base.Unmarshal(r);
            // Four bytes in network order build the IPv4 address; a short stream makes fewer bytes
            // and the IPAddress constructor rejects them.
            m_address = new IPAddress(r.ReadBytes(4));
        }

        internal override void Marshal(BinaryWriter w)
        {
            base.Marshal(w);
            // Always writes the four address bytes checked by the public constructor.
            w.Write(m_address.GetAddressBytes());
        }
    }
}
