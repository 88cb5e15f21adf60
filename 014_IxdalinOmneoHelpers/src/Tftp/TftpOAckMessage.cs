using System.Collections.Generic;
using System.IO;

namespace Ixdalin.Omneo.Helpers.Tftp
{
    /// <summary>
    /// TftpOAckMessage is a TFTP Message for the event of containing option acknowledge messages.
    /// </summary>
    public class TftpOAckMessage : TftpMessage
    {
        #region fields
        
        // the list of options
        private Dictionary<string, string> m_options = new Dictionary<string, string>();
        #endregion fields
       
        #region constructor/destructor

        /// <summary>
        /// First overload of the TftpOAckMessage constructor
        /// </summary>
        public TftpOAckMessage()
            : base(MessageType.TFTP_OACK)
        {
        }
        /// <summary>
        /// Second overload of the TftpOAckMessage constructor
        /// </summary>
        /// <param name="options">the list of options that should be send</param>
        public TftpOAckMessage(Dictionary<string, string> options)
            : base(MessageType.TFTP_OACK)
        {
            // The dictionary is stored by reference, so whatever the caller does to it later shows
            // up in Marshal and Size.
            m_options = options;
        }

        #endregion constructor/destructor

        #region methods


        /// <summary>
        /// See base class for comment
        /// </summary>
        /// <param name="writer">Writer encapsulating binary-stream</param>
        protected override void Marshal(BinaryWriter writer)
        {
            if (writer != null)
            {
                base.Marshal(writer);

                // The options are written as name/value string pairs in the dictionary's
                // enumeration order.
                foreach (KeyValuePair<string, string> option in m_options)
                {
                    writer.Write(option.Key);
                    writer.Write(option.Value);
                }
            }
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

                // Read name/value option pairs until the end of the stream.
                while (reader.BaseStream.Position < reader.BaseStream.Length)
                {
                    string optionName = reader.ReadString();
                    string optionValue = reader.ReadString();

                    m_options.Add(optionName, optionValue);
                }
            }
        }

        /// <summary>
        /// gets the size of the message
        /// </summary>
        protected override int Size
        {
            get
            {
                // The running size is kept as a ushort, so a total above 65535 wraps around.
                ushort size = (ushort)base.Size;

                foreach (KeyValuePair<string, string> option in m_options)
                {
                    size += (ushort)(option.Key.Length + 1 + option.Value.Length + 1);
                }

                return size;
            }
        }
        #endregion methods
    }

}
