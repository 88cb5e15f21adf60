using System.IO;

namespace Ixdalin.Omneo.Helpers.Tftp
{
    /// <summary>
    /// TftpDataMessage is a TFTP Message for the event of containing 
    /// the data packets of a transfer.
    /// </summary>
    public class TftpDataMessage : TftpMessage
    {
        #region fields

        // the block id number.
        private ushort m_block;

        // The actual data to be sent.
        private byte[] m_data;

        #endregion fields

        #region properties

        /// <summary>
        /// Gets the block id
        /// </summary>
        public ushort BlockId
        {
            get { return m_block; }
        }

        #endregion properties

        #region constructor/destructor

        /// <summary>
        /// First constructor overload of the TftpDataMessage constructor
        /// This version needs to be called when the incoming message is to be decoded.
        /// </summary>
        public TftpDataMessage()
            : base(MessageType.TFTP_DATA)
        {
        }

        /// <summary>
        /// Second constructor overload of the TftpDataMessage constructor
        /// </summary>
        /// <param name="blockId">the block number of this data</param>
        /// <param name="data">the actual data bytes</param>
        public TftpDataMessage(ushort blockId, byte[] data)
            : base(MessageType.TFTP_DATA)
        {
            m_block = blockId;
            m_data = data;
        }

        #endregion constructor/destructor

        #region methods

        /// <summary>
        /// Returns the actual bytes for this data object
        /// </summary>
        /// <returns>a byte array</returns>
        public byte[] GetData()
        {
            return m_data;
        }

        /// <summary>
        /// See base class for comment
        /// </summary>
        /// <param name="reader">Reader containing binary stream of the protocol message</param>
        protected override void Unmarshal(BinaryReader reader)
        {
            // Check if reader is available
            if (reader != null)
            {
                // First call the base class.
                base.Unmarshal(reader);
                m_block = reader.ReadUInt16();
                // The payload is the rest of the packet after the 2-byte opcode and the 2-byte
                // block number; for example a 516-byte packet gives 512 data bytes.
                m_data = reader.ReadBytes(ExpectedLength - base.Size - 2);
            }
        }

        /// <summary>
        /// See base class for comment
        /// </summary>
        /// <param name="writer">Writer encapsulating binary-stream</param>
        protected override void Marshal(BinaryWriter writer)
        {
            if (writer != null)
            {
                //have to write out the message type, the blockid, and the data
                //blockid first.

                base.Marshal(writer);
                // The block number goes before the data, as the protocol requires.
                writer.Write(m_block);

                // some packets have no data (i.e. the final packet of the transfer)
                if (m_data != null)
                {
                    // A null payload writes only the header; Size counts null as zero bytes so the
                    // two stay consistent.
                    writer.Write(m_data);
                }
            }
        }

        /// <summary>
        /// Gets the size of the message in bytes
        /// </summary>
        protected override int Size
        {
            get
            {
                //all we need to know is the block id length plus the data length
                //which will account for the total length.
                int dataLength = 0;

                // some packets have no data (i.e. the final packet of the transfer)
                if (m_data != null)
                {
                    dataLength = m_data.Length;
                }

                // The total is the opcode, the 2-byte block number and the payload.
                return base.Size + 2 + dataLength;
            }
        }

        #endregion methods
    }
}
