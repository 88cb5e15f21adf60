/*
 * Adds length-prefixed BOOTP options, each serialized as the base option fields, then one length
 * byte, then a payload whose byte count the length records. Each concrete option has two
 * constructors. The internal parameterless one leaves the length at zero so that Unmarshal can
 * fill the length and the payload from a stream. The public one takes a value and fixes the length
 * to match the payload that Marshal will write. Size adds 1 for the length byte plus the stored
 * length, so it is only correct while the length and the payload size agree.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;

namespace Ixdalin.Omneo.Helpers.Bootp
{
    /// <summary>
    /// Base class for options that carry a one-byte payload length after the base option fields.
    /// </summary>
    public abstract class BootpLengthOption : BootpOption
    {
        /// <summary>
        /// The payload byte count. It is set once by a constructor or by Unmarshal, and Marshal and
        /// Size both read it.
        /// </summary>
        byte m_length;

        protected byte Length
        {
            get
            {
                return m_length;
            }
        }

        /// <summary>
        /// Used before Unmarshal; the length stays zero until it is read from the stream.
        /// </summary>
        protected BootpLengthOption(OptionId option)
            : base(option)
        { }

        protected BootpLengthOption(OptionId option, byte length)
            : base(option)
        {
            m_length = length;
        }

        /// <summary>
        /// Order matters: the base fields are read first, then the length byte, and the subclass
        /// then reads its payload with Length already set.
        /// </summary>
        internal override void Unmarshal(BinaryReader r)
        {
            base.Unmarshal(r);
            m_length = r.ReadByte();
        }

        internal override void Marshal(BinaryWriter w)
        {
            base.Marshal(w);
            w.Write(m_length);
        }

        /// <summary>
        /// Sealed, so every subclass reports base size + 1 + Length. For example, a host name of 5
        /// characters gives base.Size + 6.
        /// </summary>
        internal override sealed Int32 Size
        {
            get { return base.Size + 1 + m_length; }
        }
    }

    public sealed class BootpHostNameOption : BootpLengthOption
    {
        string m_hostName;

        public String HostName
        {
            get { return m_hostName; }
        }

        internal BootpHostNameOption()
            : base(OptionId.HostName)
        { }

        /// <summary>
        /// The length is the character count cast to a byte. ASCII encoding then writes one byte
        /// per character, so the payload matches it.
        /// </summary>
        public BootpHostNameOption(string hostName)
            : base(OptionId.HostName, hostName != null ? (byte)hostName.Length : (byte)0)
        {
            if (String.IsNullOrEmpty(hostName))
            {
                throw new ArgumentException("Host name should be at least 1 byte in length", "hostName");
            }

            m_hostName = hostName;
        }

        internal override void Unmarshal(BinaryReader r)
        {
            base.Unmarshal(r);

            // Reads exactly Length bytes and decodes them as ASCII.
            byte[] chars = r.ReadBytes(Length);
            m_hostName = Encoding.ASCII.GetString(chars);
        }

        internal override void Marshal(BinaryWriter w)
        {
            base.Marshal(w);

            byte[] str = Encoding.ASCII.GetBytes(m_hostName);

            w.Write(str);
        }

    }

    public sealed class BootpDHCPMessageTypeOption : BootpLengthOption
    {
        MessageType m_type;

        public MessageType Type
        {
            get { return m_type; }
        }

        internal BootpDHCPMessageTypeOption()
            : base(OptionId.DHCPMessageType)
        { }

        /// <summary>
        /// The payload is always the single byte of the message type, so the length is fixed at 1.
        /// </summary>
        public BootpDHCPMessageTypeOption(MessageType type)
            : base(OptionId.DHCPMessageType, 1)
        { 
            m_type = type;
        }

        internal override void Unmarshal(BinaryReader r)
        {
            base.Unmarshal(r);

            m_type = (MessageType)r.ReadByte();
        }

        internal override void Marshal(BinaryWriter w)
        {
            base.Marshal(w);

            w.Write((byte)m_type);
        }

        public enum MessageType
        {
            Unknown = 0,
            DhcpDiscover = 1,
            DhcpOffer = 2,
            DhcpRequest = 3,
            DhcpDecline = 4,
            DhcpAck = 5,
            DhcpNak = 6,
            DhcpRelease = 7,
            DhcpInform = 8
        }
    }

    public sealed class BootpParameterRequestListOption : BootpLengthOption
    {
        /// <summary>
        /// Starts empty in the parameterless constructor, so Unmarshal appends to an empty list.
        /// </summary>
        List<OptionId> m_parameters;

        /// <summary>
        /// Each call wraps the current list in a new read-only view; callers cannot add to or
        /// remove from it.
        /// </summary>
        public System.Collections.ObjectModel.ReadOnlyCollection<OptionId> Parameters
        {
            get
            {
                return new System.Collections.ObjectModel.ReadOnlyCollection<OptionId>(m_parameters);
            }
        }

        internal BootpParameterRequestListOption()
            : base(OptionId.ParameterRequestList)
        {
            m_parameters = new List<BootpOption.OptionId>();
        }

        /// <summary>
        /// One byte per requested option, so the length is the collection count. The input is
        /// copied, so later changes to the caller's collection are not seen.
        /// </summary>
        public BootpParameterRequestListOption(ICollection<OptionId> parameters)
            : base(OptionId.ParameterRequestList, parameters != null ? (byte)parameters.Count : (byte)0)
        {
            if (parameters == null)
            {
                throw new ArgumentNullException("parameters");
            }
            m_parameters = new List<OptionId>(parameters);
        }

        /// <summary>
        /// Each payload byte is read back as one OptionId, in wire order.
        /// </summary>
        internal override void Unmarshal(BinaryReader r)
        {
            base.Unmarshal(r);

            byte[] data = r.ReadBytes(Length);

            foreach (byte c in data)
            {
                m_parameters.Add((OptionId)c);
            }
        }

        internal override void Marshal(BinaryWriter w)
        {
            base.Marshal(w);
            foreach (OptionId option in m_parameters)
            {
                w.Write((byte)option);
            }
        }
    }

    public sealed class BootpMaximumDHCPMessageSizeOption : BootpLengthOption
    {
        int m_maxSize;

        public Int32 MaximumSize
        {
            get { return m_maxSize; }
        }

        internal BootpMaximumDHCPMessageSizeOption()
            : base(OptionId.MaximumDHCPMessageSize)
        { }

        /// <summary>
        /// The length is fixed at 2. The value is written and read as an unsigned 16-bit number, so
        /// only the low 16 bits of maxSize are sent.
        /// </summary>
        public BootpMaximumDHCPMessageSizeOption(Int32 maxSize)
            : base(OptionId.MaximumDHCPMessageSize, 2)
        {
            m_maxSize = maxSize;
        }

        internal override void Unmarshal(BinaryReader r)
        {
            base.Unmarshal(r);
            m_maxSize = r.ReadUInt16();
        }

        internal override void Marshal(BinaryWriter w)
        {
            base.Marshal(w);
            w.Write((ushort)m_maxSize);
        }
    }

    public sealed class BootpRequestedIPAddressOption : BootpLengthOption
    {
        System.Net.IPAddress m_address;

        public System.Net.IPAddress RequestedAddress
        {
            get {  return m_address; }
        }

        internal BootpRequestedIPAddressOption()
            : base(OptionId.RequestedIPAddress)
        { }

        /// <summary>
        /// The length is fixed at 4 bytes, and only IPv4 addresses are accepted, so the payload
        /// always fits.
        /// </summary>
        public BootpRequestedIPAddressOption(System.Net.IPAddress address)
            : base(OptionId.RequestedIPAddress, 4)
        {
            if (address == null)
            {
                throw new ArgumentNullException("address");
            }

            if (address.AddressFamily != System.Net.Sockets.AddressFamily.InterNetwork)
            {
                throw new ArgumentOutOfRangeException("address", "Only address family InterNetwork supported");
            }

            m_address = address;
        }

        /// <summary>
        /// Reads four bytes as the IPv4 address.
        /// </summary>
        internal override void Unmarshal(BinaryReader r)
        {
            base.Unmarshal(r);

            byte[] addrBytes = r.ReadBytes(4);
            m_address = new System.Net.IPAddress(addrBytes);
        }

        internal override void Marshal(BinaryWriter w)
        {
            base.Marshal(w);
            w.Write(m_address.GetAddressBytes());
        }
    }
}
