/*
 * Event data for TFTP transfers: a base with host, port and file name, and two subclasses that add
 * a progress value or a finished state. Equality compares field by field. Each subclass first
 * requires the base fields to match and then the other object to be of its own type.
 */
namespace Ixdalin.Omneo.Helpers.Tftp
{
    using System;

    public class TftpEventArgs : EventArgs
    {
        string m_host;
        int m_port;
        string m_fileName;

        public string Host
        {
            get { return m_host; }
        }

        public int Port
        {
            get { return m_port; }
        }

        public string FileName
        {
            get { return m_fileName; }
        }

        /// <summary>
        /// Protected, so instances come only from the progress and finished subclasses.
        /// </summary>
        protected TftpEventArgs(string host, int port, string fileName)
        {
            m_host = host;
            m_port = port;
            m_fileName = fileName;
        }

        public override bool Equals(object obj)
        {
            bool isEqual = true;
            TftpEventArgs t = obj as TftpEventArgs;

            // Null, or an object that is not TftpEventArgs, compares unequal.
            if (isEqual && t != null)
            {
                // The static String.Equals is ordinal and case-sensitive, and treats two nulls as
                // equal.
                if (!String.Equals(t.m_host, m_host) ||
                    t.m_port != m_port ||
                    !String.Equals(t.m_fileName, m_fileName)
                    )
                {
                    isEqual = false;
                }
            }
            else
            {
                isEqual = false;
            }

            return isEqual;
        }

        public override int GetHashCode()
        {
            // This combines the host, port and file name that Equals compares, so equal objects
            // get equal hashes. A null host or file name throws here.
            return m_host.GetHashCode() ^ m_port ^ m_fileName.GetHashCode();
        }
    }

    public class TftpProgressEventArgs : TftpEventArgs
    {
        double m_progress;

        public double Progress
        {
            get { return m_progress; }
        }

        public TftpProgressEventArgs(string host, int port, string fileName, double progress)
            : base(host, port, fileName)
        {
            m_progress = progress;
        }

        public override bool Equals(object obj)
        {
            // base.Equals accepts any TftpEventArgs, so the type check below rejects a finished
            // event with the same host, port and file.
            bool isEqual = base.Equals(obj);
            TftpProgressEventArgs t = obj as TftpProgressEventArgs;

            if (isEqual && t != null)
            {
                // Exact comparison: 0.5 and 0.50000001 are unequal.
                if (t.m_progress != m_progress
                    )
                {
                    isEqual = false;
                }
            }
            else
            {
                isEqual = false;
            }

            return isEqual;
        }

        public override int GetHashCode()
        {
            return base.GetHashCode() ^ m_progress.GetHashCode();
        }
    }

    public class TftpFinishedEventArgs : TftpEventArgs
    {
        /// <summary>
        /// Outcome of a transfer as reported in State.
        /// </summary>
        public enum TftpFinishedState
        {
            Success,
            UnknownFailure,
            NoAckreceived,
            TimeOut,
        }
        
        TftpFinishedState m_state;

        public TftpFinishedState State
        {
            get { return m_state; }
        }

        public TftpFinishedEventArgs(string host, int port, string fileName, TftpFinishedState state)
            : base(host, port, fileName)
        {
            m_state = state;
        }

        public override bool Equals(object obj)
        {
            bool isEqual = base.Equals(obj);
            TftpFinishedEventArgs t = obj as TftpFinishedEventArgs;

            if (isEqual && t != null)
            {
                if (t.m_state != m_state
                    )
                {
                    isEqual = false;
                }
            }
            else
            {
                isEqual = false;
            }

            return isEqual;
        }

        public override int GetHashCode()
        {
            return base.GetHashCode() ^ m_state.GetHashCode();
        }
    }
}
