/*
 * Mirrors NetworkBinaryReader. It writes into a caller-supplied byte array through a MemoryStream
 * and reverses BitConverter's host-order bytes for each overridden numeric write, so a
 * little-endian host emits network order; for example, the uint 0x01020304 goes out as 01 02 03
 * 04.
 */
using System;
using System.IO;
using System.Text;

namespace Ixdalin.Omneo.Helpers
{
	public class NetworkBinaryWriter : System.IO.BinaryWriter
	{
		public NetworkBinaryWriter(byte[] buffer) : base(new MemoryStream(buffer))
		{
		}
		
		public override void Write (uint value)
		{
			byte[] bytes = BitConverter.GetBytes(value);
			Array.Reverse(bytes);
			base.Write (bytes, 0, bytes.Length);
		}

		public override void Write (ulong value)
		{
			byte[] bytes = BitConverter.GetBytes(value);
			Array.Reverse(bytes);
			base.Write (bytes, 0, bytes.Length);
		}

		public override void Write (int value)
		{
			byte[] bytes = BitConverter.GetBytes(value);
			Array.Reverse(bytes);
			base.Write (bytes, 0, bytes.Length);
		}
		
		public override void Write (ushort value)
		{
			byte[] bytes = BitConverter.GetBytes(value);
			Array.Reverse(bytes);
			base.Write (bytes, 0, bytes.Length);
		}
		
		/// <summary>
		/// Writes a 16-bit character count in network order, then the characters; null and empty
		/// strings both become a lone count of 0.
		/// </summary>
		public override void Write (string value)
		{
			if ( !String.IsNullOrEmpty(value) )
			{
				this.Write((ushort)value.Length);
				this.Write(value.ToCharArray(), 0, value.Length);
			}
			else
			{
				this.Write((ushort) 0);
			}
		}

		public override void Write (double value)
		{
			byte[] bytes = BitConverter.GetBytes(value);
			Array.Reverse(bytes);
			base.Write (bytes, 0, bytes.Length);
		}
		
		public override void Write (float value)
		{
			byte[] bytes = BitConverter.GetBytes(value);
			Array.Reverse(bytes);
			base.Write (bytes, 0, bytes.Length);
		}
	}
}
