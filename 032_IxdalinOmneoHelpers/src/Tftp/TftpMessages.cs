/*
 * Converts TFTP packets between byte arrays and message objects. Create reads the two-byte opcode,
 * builds the matching subclass, records the packet length in ExpectedLength and lets the subclass
 * Unmarshal the rest. GetMarshalledData goes the other way: it allocates exactly Size bytes and
 * lets Marshal fill them. Each subclass must keep Size equal to what its Marshal writes, counting
 * a string as one byte per character plus the zero terminator.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Globalization;

using Oca.HostInterface.Interfaces;

namespace Ixdalin.Omneo.Helpers.Tftp
{
    public class TftpMessage
    {
        /// <summary>
        /// Opcode values as sent on the wire; Create builds no message for TFTP_NONE or unlisted
        /// values.
        /// </summary>
        public enum MessageType
        {
            TFTP_NONE = 0,
            TFTP_RRQ = 1,
            TFTP_WRQ = 2,
            TFTP_DATA = 3,
            TFTP_ACK = 4,
            TFTP_ERROR = 5,
            TFTP_OACK = 6
        }

        /// <summary>
        /// Option names matched case-insensitively when a read request is parsed.
        /// </summary>
        public const string BLKSIZE_ID = "blksize";
        public const string TIMEOUT_ID = "timeout";

        MessageType m_messageType;

        /// <summary>
        /// Total byte count of the received packet, opcode included; Create sets it before
        /// Unmarshal, and TftpDataMessage uses it to size its payload.
        /// </summary>
        int m_expectedLength;

        public MessageType Type
        {
            get { return m_messageType; }
        }

        public int ExpectedLength
        {
            get { return m_expectedLength; }
            set { m_expectedLength = value; }
        }

        protected TftpMessage(MessageType t)
        {
            m_messageType = t;
        }

        /// <summary>
        /// The buffer is exactly Size bytes, so Size must match what Marshal writes.
        /// </summary>
        public Byte[] GetMarshalledData()
        {
            Byte[] buffer = new Byte[Size];
            TftpBinaryWriter writer = new TftpBinaryWriter(buffer);

            Marshal(writer);

            writer.Close();

            return buffer;
        }

        /// <summary>
        /// Empty because Create has already read the opcode before the subclass is called.
        /// </summary>
        protected virtual void Unmarshal(BinaryReader r)
        {
        }

        protected virtual void Marshal(BinaryWriter w)
        {
            w.Write((UInt16)this.Type);
        }

        /// <summary>
        /// Bytes Marshal writes; at this level only the opcode.
        /// </summary>
        protected virtual Int32 Size
        {
            get
            {
                return 2; /*sizeof(UInt16) */
            }
        }
    

        /// <summary>
        /// Returns null for null input, for two bytes or fewer (an opcode alone), for an unlisted
        /// opcode, and for a packet that ends before a field is complete. Exceptions other than
        /// EndOfStreamException are not caught.
        /// </summary>
        public static TftpMessage Create(Byte[] data)
        {
            TftpMessage msg = null;

            if (data != null && data.Length > 2)
            {
                try
                {
                    TftpBinaryReader r = new TftpBinaryReader(data);
                    switch ((MessageType)r.ReadUInt16())
                    {
                        case MessageType.TFTP_RRQ:
                            msg = new TftpRRQMessage();
                            break;

                        case MessageType.TFTP_WRQ:
                            msg = new TftpWRQMessage();
                            break;

                        case MessageType.TFTP_ACK:
                            msg = new TftpAckMessage();
                            break;

                        case MessageType.TFTP_DATA:
                            msg = new TftpDataMessage();
                            break;

                        case MessageType.TFTP_ERROR:
                            msg = new TftpErrorMessage();
                            break;

                        case MessageType.TFTP_OACK:
                            msg = new TftpOAckMessage();
                            break;
                    }

                    if (msg != null)
                    {
                        msg.ExpectedLength = data.Length;
                        msg.Unmarshal(r);
                    }

                    r.Close();
                }
                catch (EndOfStreamException)
                {
                    OcfHostInterface.LogError("Incomplete message received");
                    msg = null;
                }
            }

            return msg;
        }
    }

    /// <summary>
    /// Read request: file name, mode, then optional name/value pairs. A parsed blksize and timeout
    /// land in BlockSize, TimeOut and Options, but Marshal only ever sends the timeout.
    /// </summary>
    public class TftpRRQMessage : TftpMessage
    {
        const UInt16 DEFAULT_BLKSIZE = 512;
        const UInt16 DEFAULT_TIMEOUT = 2;

        string m_fileName;
        string m_mode;

        public string FileName
        {
            get { return m_fileName; }
        }

        public string Mode
        {
            get { return m_mode; }
        }

        /// <summary>
        /// Stays 512 unless a valid blksize option is parsed.
        /// </summary>
        UInt16 m_blkSize = DEFAULT_BLKSIZE;

        public UInt16 BlockSize
        {
            get { return m_blkSize; }
        }

        UInt16 m_timeout = DEFAULT_TIMEOUT;

        public UInt16 TimeOut
        {
            get { return m_timeout; }
        }

        /// <summary>
        /// Only options that were recognised and parsed successfully, with their text values.
        /// </summary>
        Dictionary<String, String> m_options = new Dictionary<string, string>();

        public Dictionary<String, String> Options
        {
            get { return m_options; }
        }

        public TftpRRQMessage()
            : base(TftpMessage.MessageType.TFTP_RRQ)
        { }

        public TftpRRQMessage(string fileName, string mode)
            : base(TftpMessage.MessageType.TFTP_RRQ)
        {
            m_fileName = fileName;
            m_mode = mode;
        }

        /// <summary>
        /// A timeout other than 2 makes Marshal append a timeout option.
        /// </summary>
        public TftpRRQMessage(string fileName, string mode, UInt16 timeout)
            : base(TftpMessage.MessageType.TFTP_RRQ)
        {
            m_fileName = fileName;
            m_mode = mode;
            m_timeout = timeout;
        }

        protected override void Unmarshal(BinaryReader r)
        {
            base.Unmarshal(r);

            m_fileName = r.ReadString();
            m_mode = r.ReadString();

            // Options run to the end of the packet; a name without its value reads past the end of
            // the data.
            while (r.BaseStream.Position < r.BaseStream.Length)
            {
                string optionName = r.ReadString();
                string optionValue = r.ReadString();

                // The first occurrence of a name is used and repeats are skipped.
                if (!m_options.ContainsKey(optionName))
                {
                    bool validOption = false;

                    if (optionName.Equals(BLKSIZE_ID, StringComparison.OrdinalIgnoreCase))
                    {
                        // TryParse sets the field to 0 on failure, hence the reset; "70000" or
                        // "abc" leave the default 512 and are not stored in Options.
                        validOption = UInt16.TryParse(optionValue, out m_blkSize);

                        if (!validOption)
                        {
                            m_blkSize = DEFAULT_BLKSIZE;
                        }
                    }
                    else if (optionName.Equals(TIMEOUT_ID, StringComparison.OrdinalIgnoreCase))
                    {
                        validOption = UInt16.TryParse(optionValue, out m_timeout);

                        if (!validOption)
                        {
                            m_timeout = DEFAULT_TIMEOUT;
                        }
                    }
                    else
                    {
                        // Unknown options are logged and dropped.
                        OcfHostInterface.LogWarning("Unknown TFTP option received {0}", optionName);
                    }

                    if (validOption)
                    {
                        m_options.Add(optionName, optionValue);
                    }
                }
            }
        }

        protected override void Marshal(BinaryWriter w)
        {
            base.Marshal(w);

            w.Write(m_fileName);
            w.Write(m_mode);

            // blksize is never written, even when BlockSize differs from its default.
            if (DEFAULT_TIMEOUT != m_timeout)
            {
                w.Write(TIMEOUT_ID);
                w.Write(m_timeout.ToString(CultureInfo.InvariantCulture));
            }
        }

        protected override int Size
        {
            get
            {
                // Example: "boot.img", "octet" and timeout 5 give 2 + 9 + 6 + 8 + 2 = 27 bytes.
                int length = base.Size + (m_fileName.Length + 1) + (m_mode.Length + 1);

                if (DEFAULT_TIMEOUT != m_timeout)
                {
                    length += TIMEOUT_ID.Length + 1 + (m_timeout.ToString(CultureInfo.InvariantCulture).Length + 1);
                }

                return length;
            }
        }
    }

    /// <summary>
    /// Write request: file name and mode only. The mode is upper-cased both when built and when
    /// parsed, so Mode is always upper case.
    /// </summary>
    public class TftpWRQMessage : TftpMessage
    {
        const string REQUEST_MODE_NETASCII = "NETASCII";
        const string REQUEST_MODE_OCTET = "OCTET";
        const string REQUEST_MODE_MAIL = "MAIL";

        string m_fileName;
        string m_mode;

        public string FileName
        {
            get { return m_fileName; }
        }

        public string Mode
        {
            get { return m_mode; }
        }

        public TftpWRQMessage()
            : base(TftpMessage.MessageType.TFTP_WRQ)
        { }

        public TftpWRQMessage(string fileName, string mode)
            : base(TftpMessage.MessageType.TFTP_WRQ)
        {
            m_fileName = fileName;
            m_mode = mode.ToUpperInvariant();
        }

        protected override void Unmarshal(BinaryReader r)
        {
            base.Unmarshal(r);

            m_fileName = r.ReadString();
            m_mode = r.ReadString().ToUpperInvariant();
        }

        protected override void Marshal(BinaryWriter w)
        {
            base.Marshal(w);

            w.Write(m_fileName);
            w.Write(m_mode);
        }

        protected override int Size
        {
            get
            {
                return base.Size + m_fileName.Length + 1 + m_mode.Length + 1;
            }
        }
    }

    /// <summary>
    /// Data packet: a block number, then the rest of the packet as payload.
    /// </summary>
    public class TftpDataMessage : TftpMessage
    {
        UInt16 m_block;
        byte[] m_data;

        public UInt16 BlockId
        {
            get { return m_block; }
        }

        public TftpDataMessage()
            : base(TftpMessage.MessageType.TFTP_DATA)
        { }

        public TftpDataMessage(UInt16 blockId, byte[] data)
            : base(TftpMessage.MessageType.TFTP_DATA)
        {
            m_block = blockId;
            m_data = data;
        }

        public Byte[] GetData()
        {
            return m_data;
        }  

        protected override void Unmarshal(BinaryReader r)
        {
            base.Unmarshal(r);

            m_block = r.ReadUInt16();
            // Payload is the packet length minus opcode and block number: a 516-byte packet yields
            // 512 bytes, and a 4-byte packet an empty array.
            m_data = r.ReadBytes(ExpectedLength - base.Size - sizeof(UInt16));
        }

        protected override void Marshal(BinaryWriter w)
        {
            base.Marshal (w);

            w.Write(m_block);

            // A message from the parameterless constructor has no data and marshals as opcode and
            // block only.
            if (m_data != null)
            {
                w.Write(m_data);
            }
        }

        protected override int Size
        {
            get
            {
                int dataLength = 0;

                if (m_data != null)
                {
                    dataLength = m_data.Length;
                }

                return base.Size + sizeof(UInt16) + dataLength;
            }
        }
    }

    /// <summary>
    /// Acknowledgement: opcode and block number, four bytes in all.
    /// </summary>
    public class TftpAckMessage : TftpMessage
    {
        UInt16 m_block;

        public UInt16 Block
        {
            get { return m_block; }
        }

        public TftpAckMessage()
            : base(TftpMessage.MessageType.TFTP_ACK)
        { }

        public TftpAckMessage(UInt16 blockid)
            : base(TftpMessage.MessageType.TFTP_ACK)
        {
            m_block = blockid;
        }
        
        protected override void Unmarshal(BinaryReader r)
        {
            base.Unmarshal(r);

            m_block = r.ReadUInt16();
        }

        protected override void Marshal(BinaryWriter w)
        {
            base.Marshal (w);

            w.Write(m_block);
        }

        protected override int Size
        {
            get
            {
                return base.Size + sizeof(UInt16);
            }
        }
    }

    /// <summary>
    /// Option acknowledgement: name/value string pairs up to the end of the packet.
    /// </summary>
    public class TftpOAckMessage : TftpMessage
    {
        Dictionary<string, string> m_options = new Dictionary<string, string>();

        public TftpOAckMessage()
            : base(TftpMessage.MessageType.TFTP_OACK)
        { }

        public TftpOAckMessage(Dictionary<string, string> options)
            : base(TftpMessage.MessageType.TFTP_OACK)
        {
            m_options = options;
        }

        protected override void Marshal(BinaryWriter w)
        {
            base.Marshal(w);

            foreach (KeyValuePair<string, string> option in m_options)
            {
                w.Write(option.Key);
                w.Write(option.Value);
            }
        }

        protected override void Unmarshal(BinaryReader r)
        {
            base.Unmarshal(r);

            while (r.BaseStream.Position < r.BaseStream.Length)
            {
                string key = r.ReadString();
                string val = r.ReadString();

                // Indexer rather than Add, so a repeated name keeps its last value instead of
                // throwing.
                m_options[key] = val;
            }
        }

        protected override int Size
        {
            get
            {
                // Example: one option blksize=1428 gives 2 + 8 + 5 = 15 bytes.
                UInt16 length = (UInt16)base.Size;

                foreach (KeyValuePair<string, string> option in m_options)
                {
                    length += (UInt16)(option.Key.Length + 1 + option.Value.Length + 1);
                }

                return length;
            }
        }
    }
}
