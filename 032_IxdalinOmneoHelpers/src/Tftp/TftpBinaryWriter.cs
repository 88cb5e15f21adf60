/*
 * Writes a string as ASCII bytes followed by a zero byte, the form TftpBinaryReader reads back.
 */
namespace Ixdalin.Omneo.Helpers.Tftp
{
    using System.Text;

    public class TftpBinaryWriter : NetworkBinaryWriter
    {
        public TftpBinaryWriter(byte[] buffer) : base (buffer)
        {}

        public override void Write(string value)
        {
            byte[] bytes = Encoding.ASCII.GetBytes(value);
            this.Write(bytes);
            this.Write((byte)0);
        }
    }
}
