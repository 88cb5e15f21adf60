using System;
using System.Text;

namespace Ixdalin.Omneo.Helpers.Bootp
{
	public class BootpBinaryReader : NetworkBinaryReader
	{
		public BootpBinaryReader(byte[] buffer) : base(buffer)
		{
		}

		/// <summary>
		/// BOOTP text fields are fixed-width and NUL-padded with no length prefix, so the
		/// parameterless overload is blocked.
		/// </summary>
		public override string ReadString ()
		{
			throw new NotImplementedException("Use ReadString(int maxLength) instead");
		}

		///<summary>
		/// Reads a BOOTP string of variable length from the stream, up to maxLength bytes long
		/// The string is read one byte at a time until a NULL byte is reached. The returned string
		/// can be shorter than maxLength bytes. However, the amount of bytes read from the stream
		/// is always maxLength. This allows for maintaining lock step with the stream. Remaining 
		/// bytes after a NULL character are read, but not included in the resulting string.
		///</summary> 
		public string ReadString(int maxLength)
		{
			StringBuilder builder = new StringBuilder(maxLength);
			bool reading = true;
			int count = 0;
			// The increment still runs on the pass that reads the NUL, so count equals bytes
			// consumed. For example, "abc" then a NUL in a 64-byte field reads 4 bytes and then
			// skips 60.
			for ( ;  reading && count < maxLength;  count++ )
			{
				byte character = ReadByte();
                if (character != 0)
                {
                    builder.Append((char)character);
                }
                else
                {
                    reading = false;
                }
			}

			this.ReadBytes(maxLength - count);

		    if( builder.Length == 0 )
		    {
                // An empty field, where the first byte is NUL, gives null rather than an empty
                // string.
                return null;
		    }

		    return builder.ToString();
		}
	}
}
