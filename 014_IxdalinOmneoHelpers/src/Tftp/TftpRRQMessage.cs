using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using Oca.HostInterface.Interfaces;

namespace Ixdalin.Omneo.Helpers.Tftp
{
    /// <summary>
    /// TftpRRQMessage is a TFTP Message for the event of containing 
    /// information for Requests for files
    /// </summary>
    public class TftpRRQMessage : TftpMessage
    {
        #region fields

        // The filename that is being requested.
        private string m_fileName;

        // The mode that the request should be in.
        private string m_mode;

        // default block size, defined by rfc 2348
        private const ushort DEFAULT_BLKSIZE = 512;

        // default timeout, defined by rfc 2349
        private const ushort DEFAULT_TIMEOUT = 2;

        // block size range, defined by rfc 2348
        private const ushort MIN_BLKSIZE = 8;
        /// <summary>
        /// 65464 is the upper bound the code accepts for blksize; values outside 8..65464 fall back
        /// to 512.
        /// </summary>
        private const ushort MAX_BLKSIZE = 65464;

        // timeout range, defined by rfc 2349
        private const ushort MIN_TIMEOUT = 1;
        /// <summary>
        /// Timeout is in seconds; values outside 1..255 fall back to 2.
        /// </summary>
        private const ushort MAX_TIMEOUT = 255;

        // TFTP blocksize option
        private ushort m_blkSize = DEFAULT_BLKSIZE;

        // TFTP timeout option
        private ushort m_timeout = DEFAULT_TIMEOUT;

        // list of options
        private Dictionary<string, string> m_options = new Dictionary<string, string>();

        #endregion fields

        #region properties

        /// <summary>
        /// Gets the filename
        /// </summary>
        public string FileName
        {
            get { return m_fileName; }
        }

        /// <summary>
        /// Gets the mode
        /// </summary>
        public string Mode
        {
            get { return m_mode; }
        }

        /// <summary>
        /// Gets the size of the block
        /// </summary>
        public ushort BlockSize
        {
            get { return m_blkSize; }
        }

        /// <summary>
        /// Gets the timeout
        /// </summary>
        public ushort TimeOut
        {
            get { return m_timeout; }
        }

        /// <summary>
        /// Gets the list of options
        /// </summary>
        public Dictionary<string, string> Options
        {
            get { return m_options; }
        }

        #endregion properties

        #region constructor/destructor

        /// <summary>
        /// Second overload of the TftpRRQMessage constructor
        /// This version needs to be called when the incoming message is to be decoded.
        /// </summary>
        public TftpRRQMessage()
            : base(MessageType.TFTP_RRQ)
        {
        }

        /// <summary>
        /// Constructor.  Required filename and mode and calls
        /// the base class constructor.
        /// </summary>
        /// <param name="fileName">the requested filename</param>
        /// <param name="mode">the mode to transfer the file in</param>
        public TftpRRQMessage(string fileName, string mode)
            : base(MessageType.TFTP_RRQ)
        {
            m_fileName = fileName;
            m_mode = mode;
        }

        /// <summary>
        /// Constructor.  Required filename and mode and timeout and calls
        /// the base class constructor.
        /// </summary>
        /// <param name="fileName">the requested filename</param>
        /// <param name="mode">the mode to transfer the file in</param>
        /// <param name="timeout">the timeout value</param>
        public TftpRRQMessage(string fileName, string mode, ushort timeout)
            : base(MessageType.TFTP_RRQ)
        {
            m_fileName = fileName;
            m_mode = mode;
            m_timeout = timeout;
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
                m_mode = reader.ReadString();

                // retrieve any options passed by the client
                while (reader.BaseStream.Position < reader.BaseStream.Length)
                {
                    string optionName = reader.ReadString();
                    string optionValue = reader.ReadString();

                    // A repeated option name keeps only its first accepted value, which also keeps
                    // Add from throwing on duplicates.
                    if (!m_options.ContainsKey(optionName))
                    {
                        bool optionParsed = false;

                        if (optionName.Equals(BLKSIZE_ID, StringComparison.OrdinalIgnoreCase))
                        {
                            // TryParse writes the field even when the range check then fails, so
                            // the reset below is needed to restore the default.
                            optionParsed = ushort.TryParse(optionValue, out m_blkSize) &&
                                           m_blkSize >= MIN_BLKSIZE && m_blkSize <= MAX_BLKSIZE;
                            if (!optionParsed)
                            {
                                m_blkSize = DEFAULT_BLKSIZE;
                            }
                        }
                        else if (optionName.Equals(TIMEOUT_ID, StringComparison.OrdinalIgnoreCase))
                        {
                            optionParsed = ushort.TryParse(optionValue, out m_timeout) &&
                                           m_timeout >= MIN_TIMEOUT && m_timeout <= MAX_TIMEOUT;
                            if (!optionParsed)
                            {
                                m_timeout = DEFAULT_TIMEOUT;
                            }
                        }
                        else
                        {
                            // Unknown options are logged but never added, so they are left out of
                            // the option acknowledgement.
                            OcfHostInterface.LogWarning("Unknown TFTP option received {0}", optionName);
                        }

                        // Only accepted options are stored; the count of stored options decides
                        // whether the handler sends an option acknowledgement.
                        if (optionParsed)
                        {
                            m_options.Add(optionName, optionValue);
                        }
                    }
                }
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
                // The timeout option is only written when it differs from the default of 2, and
                // Size must apply the same rule.
                if (DEFAULT_TIMEOUT != m_timeout)
                {
                    writer.Write(TIMEOUT_ID);
                    writer.Write(m_timeout.ToString(System.Globalization.CultureInfo.InvariantCulture));
                }
            }
        }

        /// <summary>
        /// Gets the length of the message
        /// </summary>
        protected override int Size
        {
            get
            {
                // Each string is counted as its characters plus one terminator, which assumes the
                // reader and writer write single-byte characters with a trailing zero.
                var size = base.Size + 
                            m_fileName.Length + 1 +
                            m_mode.Length + 1;

                if (DEFAULT_TIMEOUT != m_timeout)
                {
                    // Example: a timeout of 5 adds "timeout" (7+1) and "5" (1+1), which is 10
                    // bytes.
                    size += TIMEOUT_ID.Length + 1 +
                            m_timeout.ToString(CultureInfo.InvariantCulture).Length + 1;
                }
               
                return size;
            }
        }

        #endregion methods
    }
}
