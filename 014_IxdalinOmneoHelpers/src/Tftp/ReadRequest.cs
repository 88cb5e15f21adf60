/*
 * Holds one pending TFTP read: the client endpoint, the file name, the bytes to serve, the block
 * size, timeout and options to acknowledge, and when it was created. Equality and hashing use only
 * the endpoint and file name. TftpRequestHandler drops a request whose RequestTime plus TimeOut
 * seconds has already passed.
 */
using System;
using System.Collections.Generic;
using System.Net;

namespace Ixdalin.Omneo.Helpers.Tftp
{
    internal class ReadRequest
    {
        private IPEndPoint m_ipEndPoint;
        private string m_fileName;
        private byte[] m_data;
        private ushort m_blockSize;
        private ushort m_timeOut;
        private Dictionary<string, string> m_options = new Dictionary<string, string>();
        private DateTime m_requestTime;

        public IPEndPoint EndPoint
        {
            get { return m_ipEndPoint; }
        }

        public string FileName
        {
            get { return m_fileName; }
        }

        public byte[] Data
        {
            get { return m_data; }
        }

        public ushort BlockSize
        {
            get { return m_blockSize; }
        }

        public ushort TimeOut
        {
            get { return m_timeOut; }
        }

        public Dictionary<string, string> Options
        {
            get { return m_options; }
        }

        public DateTime RequestTime
        {
            get { return m_requestTime; }
        }

        public ReadRequest(IPEndPoint endpoint, string fileName, byte[] data, ushort blockSize, ushort timeOut, Dictionary<string, string> options)
        {
            // Local clock time of creation. The handler compares RequestTime plus TimeOut seconds
            // with DateTime.Now to discard stale requests.
            m_requestTime = DateTime.Now;

            m_ipEndPoint = endpoint;
            m_fileName = fileName;
            m_data = data;
            m_blockSize = blockSize;
            m_timeOut = timeOut;
            // The argument replaces the empty dictionary from the field initializer, so the
            // caller's instance is shared.
            m_options = options;
        }

        public override bool Equals(object obj)
        {
            bool retVal = false;

            var other = obj as ReadRequest;
            if (other != null)
            {
                // Data, block size, timeout and options are ignored, so two requests for the same
                // file from the same address and port compare equal.
                retVal = other.EndPoint.Equals(m_ipEndPoint) && 
                         other.FileName.Equals(m_fileName);
            }

            return retVal;
        }

        public override int GetHashCode()
        {
            // XOR of the two member hashes keeps equal requests, as Equals defines them, on equal
            // hash codes.
            return m_ipEndPoint.GetHashCode() ^
                   m_fileName.GetHashCode();
        }
    }
}
