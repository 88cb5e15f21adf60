using System.IO;

namespace Ixdalin.Omneo.Helpers.Bootp
{
    /// <summary>
    /// Allows the device to specify the maximum packet size that should be used for DHCP packets,
    /// or 576 if this option is missing.
    /// </summary>
    /// <remarks>This value will usually be 576.</remarks>
    public sealed class BootpMaximumDHCPMessageSizeOption : BootpLengthOption
    {
        private int m_maxSize;

        /// <summary>
        /// Gets the requested maximum DHCP message size (in host byte order).
        /// </summary>
        public int MaximumSize
        {
            get { return m_maxSize; }
        }

        internal BootpMaximumDHCPMessageSizeOption()
            :
            base(OptionId.MaximumDHCPMessageSize)
        {
        }

        /// <summary>
        /// Constructs a new maximum DHCP message size option.
        /// </summary>
        /// <param name="maxSize">The maximum DHCP message size (in host byte order).</param>
        public BootpMaximumDHCPMessageSizeOption(int maxSize)
            :
            base(OptionId.MaximumDHCPMessageSize, 2)
        {
            m_maxSize = maxSize;
        }

        internal override void Unmarshal(BinaryReader r)
        {
            base.Unmarshal(r);
            // Read as an unsigned 16-bit value, so the result is always 0 to 65535 and never
            // negative.
            m_maxSize = r.ReadUInt16();
        }

        internal override void Marshal(BinaryWriter w)
        {
            base.Marshal(w);
            // Truncated to 16 bits on write; a value above 65535 such as 70000 is sent as 4464.
            w.Write((ushort)m_maxSize);
        }
    }
}
