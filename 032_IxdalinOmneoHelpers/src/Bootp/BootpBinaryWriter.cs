/*
 * Writes fixed-width BOOTP text fields. Write(string, int) copies at most maxLength − 1 ASCII
 * bytes and zero-fills the rest, so a 64-byte field holding "boot" gets 4 bytes plus 60 zeros and
 * always ends in a zero.
 */
using System;
using System.Text;

namespace Ixdalin.Omneo.Helpers.Bootp
{
	public class BootpBinaryWriter : NetworkBinaryWriter
	{
		public BootpBinaryWriter(byte[] buffer) : base(buffer)
		{
		}

		public override void Write(string value)
		{
			throw new NotImplementedException("Use Write(string value, int maxLength) instead");
		}

		public void Write(string value, int maxLength)
		{
			int bytesToCopy = 0;

			if( value != null )
			{
				byte[] bytes = Encoding.ASCII.GetBytes(value);
				bytesToCopy = Math.Min(bytes.Length, maxLength - 1);
				base.Write(bytes, 0, bytesToCopy);
			}

			byte[] remainder = new byte[maxLength - bytesToCopy];
			Array.Clear(remainder, 0, remainder.Length);
			this.Write(remainder);
		}
	}
}
