using System;
using System.IO;

namespace Ixdalin.Omneo.Helpers.Tftp
{
    /// <summary>
    /// TftpWRQMessage is a TFTP Message for the event of containing information 
    /// for Write Requests
    /// </summary>
    public class TftpWRQMessage : TftpMessage
    {
        #region fields

        // Constant fields
        private const string REQUEST_MODE_NETASCII = "NETASCII";
        /// <summary>
        /// These mode constants are declared but not referenced in this class.
        /// </summary>
        private const string REQUEST_MODE_OCTET = "OCTET";
        private const string REQUEST_MODE_MAIL = "MAIL";

        // The filename to be sent.
        private string m_fileName;

        // The Mode to use for the request.
        private string m_mode;

        #endregion fields

        #region properties

        /// <summary>
        /// Gets the filename for the request.
        /// </summary>
        public string FileName
        {
            get { return m_fileName; }
        }

        /// <summary>
        /// Gets the mode associated with the Request
        /// </summary>
        public string Mode
        {
            get { return m_mode; }
        }

        #endregion

        #region constructor/destructor

        /// <summary>
        /// Second overload of the TftpWRQMessage constructor
        /// This version needs to be called when the incoming message
        /// is to be decoded.
        /// </summary>
        public TftpWRQMessage()
            : base(MessageType.TFTP_WRQ)

        {
        }


        /// <summary>
        /// Constructor.  Required filename and mode 
        /// </summary>
        /// <param name="fileName">the requested filename</param>
        /// <param name="mode">the mode to transfer the file in</param>
        /// <exception cref="ArgumentNullException"></exception> 
        public TftpWRQMessage(string fileName, string mode)
            : base(MessageType.TFTP_WRQ)
        {
            // Empty strings are rejected too, although the exception type names null.
            if (string.IsNullOrEmpty(fileName))
            {
                throw new ArgumentNullException("fileName");
            }

            if (string.IsNullOrEmpty(mode))
            {
                throw new ArgumentNullException("mode");
            }

            m_fileName = fileName;
            // The mode is upper-cased here and on decoding, so comparisons can be done in one
            // case.
            m_mode = mode.ToUpperInvariant();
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

                // Retrieve Filename.
                m_fileName = reader.ReadString();

                // Retrieve Mode
                m_mode = reader.ReadString().ToUpperInvariant();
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
                writer.Write(m_fileName);
                writer.Write(m_mode);
            }
        }

        /// <summary>
        /// Gets the length of the message
        /// </summary>
        protected override int Size
        {
            get
            {
                var size = base.Size +
                            m_fileName.Length + 1 +
                            m_mode.Length + 1;

                // Opcode plus two strings, each with a one-byte terminator, matching what Marshal
                // writes.
                return size;
            }
        }
        #endregion methods
    }
}
