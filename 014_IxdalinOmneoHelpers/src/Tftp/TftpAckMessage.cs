using System.IO;

namespace Ixdalin.Omneo.Helpers.Tftp
{
    /// <summary>
    /// TftpAckMessage is a TFTP Message for the event of containing 
    /// generic acknowledge messages.
    /// </summary>
    public class TftpAckMessage : TftpMessage
    {
        #region fields

        // The block field.
        private ushort m_block;

        #endregion fields

        #region properties

        /// <summary>
        /// Gets the Block id for the acknowledgement.
        /// </summary>
        public ushort Block
        {
            get { return m_block; }
        }

        #endregion properties

        #region constructor/destructor

        /// <summary>
        /// First overload of the TftpAckMessage constructor
        /// </summary>
        public TftpAckMessage() : base( MessageType.TFTP_ACK )
        {
        }

        /// <summary>
        /// Second overload of the TftpAckMessage constructor.  
        /// This overload is used if a block id needs to be specified
        /// </summary>
        /// <param name="blockid">The Id to add to the message.</param>
        public TftpAckMessage(ushort blockid) : base(MessageType.TFTP_ACK)
        {
            m_block = blockid;
        }

        #endregion constructor/destructor

        #region methods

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
                // The block number is the only field after the opcode.
                m_block = reader.ReadUInt16();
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
                base.Marshal(writer);
                writer.Write(m_block);
            }
        }

        /// <summary>
        /// Gets the size of the message in bytes
        /// </summary>
        protected override int Size
        {
            get
            {
                // Opcode plus the 2-byte block number gives a fixed 4 bytes.
                return base.Size + 2;
            }
        }

        #endregion methods
    }
}
