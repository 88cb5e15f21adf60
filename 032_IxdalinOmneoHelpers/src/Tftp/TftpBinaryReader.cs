/*
 * Reads a TFTP string as bytes up to a zero terminator, turning each byte into one char.
 */
namespace Ixdalin.Omneo.Helpers.Tftp
{
    using System.Text;

    public class TftpBinaryReader : NetworkBinaryReader
    {
        public TftpBinaryReader(byte[] buffer)
            : base(buffer)
        { }

        public override string ReadString()
        {
            // Stream length serves only as a capacity bound; the zero terminator is consumed but
            // left out of the result.
            StringBuilder sb = new StringBuilder((int)this.BaseStream.Length);
            bool readChar = true;

            while (readChar)
            {
                byte b = this.ReadByte();
                if (b != 0)
                {
                    sb.Append((char)b);
                }
                else
                {
                    readChar = false;
                }
            }

            return sb.ToString();
        }
    }
}
