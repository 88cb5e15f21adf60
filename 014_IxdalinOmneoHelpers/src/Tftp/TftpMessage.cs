using System;
using System.IO;
using Oca.HostInterface.Interfaces;

namespace Ixdalin.Omneo.Helpers.Tftp
{
    /// <summary>
    /// TftpMessage base class
    /// </summary>
    public class TftpMessage
    {
        #region fields

        /// <summary>
        /// The blksize option id
        /// </summary>
        public const string BLKSIZE_ID = "blksize";

        /// <summary>
        /// The timeout option id
        /// </summary>
        public const string TIMEOUT_ID = "timeout";

        // the message type
        private MessageType m_messageType;

        // The expected length of the incoming message
        private int m_expectedLength;

        #endregion fields

        #region enumerations

        /// <summary>
        /// Supported Request types
        /// </summary>
        public enum MessageType
        {
            /// <summary>
            /// TFTP no message
            /// </summary>
            TFTP_NONE = 0,

            /// <summary>
            /// TFTP Read_Request
            /// </summary>
            TFTP_RRQ = 1,

            /// <summary>
            /// TFTP Write_Request
            /// </summary>
            TFTP_WRQ = 2,

            /// <summary>
            /// TFTP Data
            /// </summary>
            TFTP_DATA = 3,

            /// <summary>
            /// TFTP Acknowledgement
            /// </summary>
            TFTP_ACK = 4,

            /// <summary>
            /// TFTP Error
            /// </summary>
            TFTP_ERROR = 5,

            /// <summary>
            /// TFTP Options Acknowledgement
            /// </summary>
            TFTP_OACK = 6,
        }

        #endregion enumerations

        #region properties

        /// <summary>
        /// Gets the TFTP Message Type
        /// </summary>
        public MessageType Type
        {
            get { return m_messageType; }
        }

        /// <summary>
        /// Expected length of the incoming message
        /// </summary>
        public int ExpectedLength
        {
            get { return m_expectedLength; }
            set { m_expectedLength = value; }
        }

        #endregion properties

        #region constructor/destructor

        /// <summary>
        /// TftpMessage constructor
        /// </summary>
        /// <param name="messageType">TFTP message type</param>
        protected TftpMessage(MessageType messageType)
        {
            m_messageType = messageType;
        }

        #endregion constructor/destructor

        #region methods

        /// <summary>
        /// Returns the binary representation of the message
        /// </summary>
        /// <returns>byte array containing the binary representation</returns>
        public byte[] GetMarshalledData()
        {
            // The buffer is sized exactly from Size, so every Marshal override must write exactly
            // as many bytes as its Size reports; writing more overflows the fixed buffer and
            // writing fewer leaves trailing zero bytes.
            var block = new byte[this.Size];

            TftpBinaryWriter binaryWriter = null;
            try
            {
                binaryWriter = new TftpBinaryWriter(block);
                // Marshal is virtual, so derived classes write the opcode via the base call first
                // and then their own fields.
                this.Marshal(binaryWriter);
            }
            finally
            {
                if (binaryWriter != null)
                {
                    binaryWriter.Close();
                }
            }

            return block;
        }

        /// <summary>
        /// Reads the ReqMessage from byte stream
        /// </summary>
        /// <param name="reader">Reader containing binary stream of the protocol message</param>
        protected virtual void Unmarshal(BinaryReader reader)
        {
        }

        /// <summary>
        /// Writes the ReqMessage to binary byte stream
        /// </summary>
        /// <param name="writer">Writer encapsulating binary-stream</param>
        protected virtual void Marshal(BinaryWriter writer)
        {
            if (writer != null)
            {
                // The opcode always takes two bytes; Size in this class returns 2 to match.
                writer.Write((ushort)Type);
            }
        }

        /// <summary>
        /// Gets the length of ReqMessage in bytes
        /// </summary>
        protected virtual int Size
        {
            // Two bytes for the opcode; derived Size overrides add their own fields on top of
            // this.
            get { return 2; }
        }

        /// <summary>
        /// Returns the appropriate Tftp message if necessary
        /// </summary>
        /// <param name="data">the incoming message</param>
        /// <returns>TftpMessage object</returns>
        public static TftpMessage Create(byte[] data)
        {
            TftpMessage retval = null;

            // Anything of two bytes or fewer is treated as carrying no more than an opcode and
            // yields null rather than a message.
            if (data != null && data.Length > 2)
            {
                TftpBinaryReader reader = null;

                try
                {
                    reader = new TftpBinaryReader(data);

                    // Determine the recieved message type
                    MessageType messageType = (MessageType)reader.ReadUInt16();

                    // Based on the Message type make an instance of a TftpMessage
                    // (or derived one) and call the base class's method.
                    switch (messageType)
                    {
                        case MessageType.TFTP_RRQ:
                            retval = new TftpRRQMessage();
                            break;
                        case MessageType.TFTP_WRQ:
                            retval = new TftpWRQMessage();
                            break;
                        case MessageType.TFTP_ACK:
                            retval = new TftpAckMessage();
                            break;
                        case MessageType.TFTP_DATA:
                            retval = new TftpDataMessage();
                            break;
                        case MessageType.TFTP_ERROR:
                            retval = new TftpErrorMessage();
                            break;
                        case MessageType.TFTP_OACK:
                            retval = new TftpOAckMessage();
                            break;
                    }

                    // ExpectedLength must be set before Unmarshal, because the data message uses
                    // it to work out its payload length.
                    if (retval != null)
                    {
                        //Set expected length for data packet calcualtions
                        retval.ExpectedLength = data.Length;

                        // We need to do this so the message can have the opportunity to set any local properties
                        // and to pull values off the byte stream.
                        retval.Unmarshal(reader);
                    }
                }
                catch (EndOfStreamException)
                {
                    // If this exception is raised then we don't have a fully formed message.
                    OcfHostInterface.LogError("Incomplete message received");
                    retval = null;
                }
                finally
                {
                    if (reader != null)
                    {
                        reader.Close();
                    }
                }
            }

            // Null means too short, an unknown opcode or a truncated message; callers must check
            // for it.
            return retval;
        }
        #endregion methods
    }
}
