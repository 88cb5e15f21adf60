using System.IO;

namespace Ixdalin.Omneo.Helpers.Tftp
{
    /// <summary>
    /// TftpErrorMessage is a TFTP Message for the event of containing 
    /// error messages during the TFTP process.
    /// </summary>
    public class TftpErrorMessage : TftpMessage
    {
        #region enumerations

        /// <summary>
        /// Tftp Error codes
        /// </summary>
        public enum ErrorCode
        {
            /// <summary>
            /// Undefined error.  See error message for details
            /// </summary>
            TFTP_ERROR_UNDEFINED         = 0,

            /// <summary>
            /// File not found
            /// </summary>
            TFTP_ERROR_FILE_NOT_FOUND    = 1,

            /// <summary>
            /// Access Violation.
            /// </summary>
            TFTP_ERROR_ACCESS_VIOLATION  = 2,

            /// <summary>
            /// Disk full or allocation failure.
            /// </summary>
            TFTP_ERROR_ALLOC_ERROR       = 3,

            /// <summary>
            /// Illegal TFTP operation.
            /// </summary>
            TFTP_ERROR_ILLEGAL_OP        = 4,

            /// <summary>
            /// Unknown transfer ID.
            /// </summary>
            TFTP_ERROR_UNKNOWN_TID       = 5,

            /// <summary>
            /// File already exists.
            /// </summary>
            TFTP_ERROR_FILE_EXISTS       = 6,

            /// <summary>
            /// No such user.
            /// </summary>
            TFTP_ERROR_INVALID_USER      = 7,
        }
        #endregion enumerations
        
        #region fields

        // The error code
        private ErrorCode m_errorCode;

        // the actual error message.
        private string m_errorMessage;

        #endregion fields
       
        #region properties

        /// <summary>
        /// Gets the Error code
        /// </summary>
        public ErrorCode Error
        {
          get {return m_errorCode;}
        }

        /// <summary>
        /// Gets the error message
        /// </summary>
        public string ErrorMessage
        {
            get { return m_errorMessage; }
        }

        #endregion properties

        #region constructor/destructor

        /// <summary>
        /// First constructor overload of the TftpErrorMessage constructor
        /// </summary>
        public TftpErrorMessage()
            : base(MessageType.TFTP_ERROR)
        {
        }

        /// <summary>
        /// Second constructor overload of the TftpErrorMessage constructor
        /// </summary>
        /// <param name="errorCode">The error code to associate with the error</param>
        /// <param name="errorMessage">Error message</param>
        public TftpErrorMessage(ErrorCode errorCode, string errorMessage)
            : base( MessageType.TFTP_ERROR)
        {
            m_errorCode = errorCode;
            m_errorMessage = errorMessage;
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
                // The error code is cast without a range check, so values outside the enum are
                // passed through unchanged.
                m_errorCode = (ErrorCode)reader.ReadUInt16();
                m_errorMessage = reader.ReadString();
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
                writer.Write((ushort)m_errorCode);
                writer.Write(m_errorMessage);
            }
        }

        /// <summary>
        /// Overrides the Size method.
        /// </summary>
        protected override int Size
        {
            get
            {
                // Opcode, the 2-byte code, and the message text plus its terminator; a null
                // message throws here.
                return base.Size + 2 + 
                        m_errorMessage.Length + 1;
            }
        }
        #endregion methods
    }
}
