/*
 * Reads network-order (big-endian) numbers from a byte array: BinaryReader reads them in host
 * order, and the overrides reverse the bytes, which converts them on a little-endian host. Only
 * the overridden numeric reads are reversed; single bytes and byte arrays pass through unchanged.
 */
using System;
using System.IO;
using System.Text;

namespace Ixdalin.Omneo.Helpers
{
	public class NetworkBinaryReader : BinaryReader
	{
		public NetworkBinaryReader(byte[] buffer) : base(new MemoryStream(buffer))
		{
		}
	
		public NetworkBinaryReader(byte[] buffer, int index, int count) : base(new MemoryStream(buffer, index, count))
		{
		}

		public override int ReadInt32 ()
		{
			int value = base.ReadInt32();
			byte[] bytes = BitConverter.GetBytes(value);
			Array.Reverse(bytes);
			return BitConverter.ToInt32(bytes, 0);
		}

		public override uint ReadUInt32 ()
		{
			uint value = base.ReadUInt32();
			byte[] bytes = BitConverter.GetBytes(value);
			Array.Reverse(bytes);
			return BitConverter.ToUInt32(bytes, 0);
		}

		public override ulong ReadUInt64 ()
		{
			ulong value = base.ReadUInt64();
			byte[] bytes = BitConverter.GetBytes(value);
			Array.Reverse(bytes);
			return BitConverter.ToUInt64(bytes, 0);
		}

		public override ushort ReadUInt16 ()
		{
			ushort value = base.ReadUInt16();
			byte[] bytes = BitConverter.GetBytes(value);
			Array.Reverse(bytes);
			return BitConverter.ToUInt16(bytes, 0);
		}

		/// <summary>
		/// Reads a 16-bit count in network order, then that many characters in the reader's
		/// encoding, so a count of 0 gives an empty string.
		/// </summary>
		public override string ReadString ()
		{
			return new string (ReadChars ((int) ReadUInt16 ()));
		}

		public override double ReadDouble ()
		{
			double value = base.ReadDouble ();
			byte[] bytes = BitConverter.GetBytes(value);
			Array.Reverse(bytes);
			return BitConverter.ToDouble(bytes, 0);
		}

		public override float ReadSingle ()
		{
			float value = base.ReadSingle ();
			byte[] bytes = BitConverter.GetBytes(value);
			Array.Reverse(bytes);
			return BitConverter.ToSingle(bytes, 0);
		}
	}
}
