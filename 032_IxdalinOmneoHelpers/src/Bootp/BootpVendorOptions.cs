/*
 * Holds the 64-byte vendor area that ends a BOOTP message: a 4-byte magic cookie followed by
 * options, each starting with a one-byte id. Unmarshal reads the cookie and then asks
 * BootpOption.Create for options until an End option, keeping those other than Pad and End and
 * skipping unsupported ids. Marshal writes the cookie, the stored options and a closing End, then
 * zero-fills to 64 bytes. Pad and End are bare id bytes, while BootpHostNameOption and
 * BootpDHCPMessageTypeOption derive from BootpLengthOption and carry a length byte and a payload.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System;
using System.IO;
using Oca.HostInterface.Interfaces;

namespace Ixdalin.Omneo.Helpers.Bootp
{
	// See RFC 1533 for the full specification
	public class BootpVendorOptions
	{
		/// <summary>
		/// Sixty-four zero bytes, written in place of the whole vendor area when there are no
		/// options.
		/// </summary>
		internal static readonly byte[] EMPTY_OPTIONS = new byte[VENDOR_BYTES_LENGTH];

		#region Fields
		private const int VENDOR_BYTES_LENGTH = 64;
		private long m_magicCookie;
		private List<BootpOption> m_options = new List<BootpOption>();
	    #endregion
		
		#region Properties
		/// <summary>
		/// True only when the cookie is zero and no options were added; Marshal then writes
		/// EMPTY_OPTIONS instead of a cookie and End.
		/// </summary>
		public bool IsEmpty
		{
			get { return (0 == m_magicCookie) && (m_options.Count == 0); }
		}
		
		public long MagicCookie
		{
			get { return m_magicCookie;	}
		}

		public ReadOnlyCollection<BootpOption> Options
		{
			// Each call wraps the live list, so later AddOption calls show through an existing
			// wrapper.
			get { return new ReadOnlyCollection<BootpOption>(m_options); }
		}
		#endregion
		
		#region Constructors
		/// <summary>
		/// Leaves the cookie at zero until Unmarshal fills it.
		/// </summary>
		internal BootpVendorOptions() {}

		public BootpVendorOptions( long magicCookie )
		{
			m_magicCookie = magicCookie;
		}
		
		public void AddOption( BootpOption option )
		{
			// Null options are ignored, so Marshal never meets a null entry.
			if( option != null )
			{
				m_options.Add(option);
			}
		}
		#endregion

		internal virtual void Unmarshal( System.IO.BinaryReader r )
		{
			m_magicCookie = r.ReadUInt32();
			// A zero cookie means no options are parsed, and the rest of the area is left unread.
			if (0 != m_magicCookie)
			{
				BootpOption option = null;
				do
				{
					option = BootpOption.Create(r);

					// A null option means an unsupported id was skipped, and Pad and End are not
					// stored. The loop runs until End; a buffer that ends first throws
					// EndOfStreamException, which BootpMessage.Create catches.
					if( option != null && option.Option != BootpOption.OptionId.Pad && option.Option != BootpOption.OptionId.End )
					{
						m_options.Add(option);
					}
				} while ( null == option || option.Option != BootpOption.OptionId.End );
			}
		}

		internal virtual void Marshal( System.IO.BinaryWriter w )
		{
			if (IsEmpty)
			{
				w.Write(EMPTY_OPTIONS);
				return;
			}
			
			int totalOptionsLength = 0;
			
			// Write the 4-byte magic cookie first. This is used in BOOTP
			// as well as DHCP packets
			w.Write((uint)m_magicCookie);
			// The cookie counts 4 bytes. For example, one DHCP message-type option (3 bytes) plus
			// End (1) makes 8, leaving 56 padding bytes.
			totalOptionsLength += 4;
			
			foreach (BootpOption option in m_options)
			{
				option.Marshal(w);
				totalOptionsLength += option.Size;
			}
			
			// Finish the list of options with an End option to mark the end of the vendor-specific data.
			BootpEndOption end = new BootpEndOption();
			end.Marshal(w);
			totalOptionsLength += end.Size;

			// Expand remainder with padding bytes
			byte[] bytes = new byte[VENDOR_BYTES_LENGTH - totalOptionsLength];
			// Zero-fills the rest so the area is exactly VENDOR_BYTES_LENGTH bytes long.
			Array.Clear(bytes, 0, bytes.Length);
			w.Write(bytes);
		}
	}
	
	public abstract class BootpOption
	{
		public enum OptionId
		{
			Pad = 0 ,
			Router = 3 ,

			HostName = 12 ,
			BootFileSize = 13 ,
			RootPath = 17 ,
			
			RequestedIPAddress = 50 ,
			DHCPMessageType = 53 ,		// BOOTP DHCP

			ParameterRequestList = 55 ,	// BOOTP DHCP

			MaximumDHCPMessageSize = 57 ,	// BOOTP DHCP

			End = 255 ,
		}

		BootpOption.OptionId m_option;
		public BootpOption.OptionId Option { get { return m_option; } }
		
		protected BootpOption ( BootpOption.OptionId option )
		{
			m_option = option;
		}

		// Factory method for inbound (server) messages
		internal static BootpOption Create( System.IO.BinaryReader r )
		{
			BootpOption option = null;

			// Consumes the id byte here, so each option's Unmarshal starts at its length byte or,
			// for Pad and End, reads nothing.
			BootpOption.OptionId optionValue = (BootpOption.OptionId)r.ReadByte();
			switch ( optionValue )
			{
				case BootpOption.OptionId.Pad:
					option = new BootpPadOption();
					break;

				case BootpOption.OptionId.HostName:
					option = new BootpHostNameOption();
					break;

				case BootpOption.OptionId.RequestedIPAddress:
					option = new BootpRequestedIPAddressOption();
					break;

				case BootpOption.OptionId.DHCPMessageType:
					option = new BootpDHCPMessageTypeOption();
					break;

				case BootpOption.OptionId.ParameterRequestList:
					option = new BootpParameterRequestListOption();
					break;

				case BootpOption.OptionId.MaximumDHCPMessageSize:
					option = new BootpMaximumDHCPMessageSizeOption();
					break;

				case BootpOption.OptionId.End:
					option = new BootpEndOption();
					break;

				default:
                    OcfHostInterface.LogWarning("Unsupported BootP option read: {0}. Option ignored.", optionValue);
					// Skips an unsupported option by reading its length byte and that many payload
					// bytes, then returns null.
					r.ReadBytes(r.ReadByte());
					break;
			}

			if( option != null )
			{
				option.Unmarshal(r);
			}

			return option;
		}

		// Unmarshal () is to be implemented by all child classes with stream-based management that differs from the base implementation
		internal virtual void Unmarshal( System.IO.BinaryReader r )
		{
		}
		
		// Marshal () is to be implemented by all child classes with stream-based management that differs from the base implementation
		internal virtual void Marshal( System.IO.BinaryWriter w )
		{
			// Writes only the id byte, which is all Pad and End carry and what a Size of 1 counts.
			w.Write((byte)Option);
		}

		internal virtual int Size
		{
			get { return 1; }
		}
	}

	#region Simple options with single-byte payload
	internal sealed class BootpPadOption : BootpOption
	{
		internal BootpPadOption() : base(OptionId.Pad)
		{
		}
	}

	internal sealed class BootpEndOption : BootpOption
	{
		internal BootpEndOption() : base(OptionId.End)
		{		
		}
	}
	#endregion

	#region Length-prefixed options
	
	// A BootpLengthOption defines a BOOTP option as defined in RFC 1533:
	// field #1: 1 byte with the option ID
	// field #2: 1 byte with the payload length (0-255) - inferred from length of data
	// field #3: <payload of variable length>
	public abstract class BootpLengthOption : BootpOption
	{
		/// <summary>
		/// Payload length in bytes, set by the constructor when building an option or by Unmarshal
		/// when parsing one.
		/// </summary>
		private byte m_length;

		protected byte Length { get { return m_length; } }

		/// <summary>
		/// Used when parsing; Unmarshal reads the length afterwards.
		/// </summary>
		protected BootpLengthOption ( BootpOption.OptionId option ) : base(option)
		{
		}

		protected BootpLengthOption ( BootpOption.OptionId option, byte length ) : base(option)
		{
			m_length = length;
		}

		internal override void Unmarshal( System.IO.BinaryReader r )
		{
			base.Unmarshal ( r );
			m_length = r.ReadByte();
		}
		
		internal override void Marshal( System.IO.BinaryWriter w )
		{
			base.Marshal ( w );

			// User-supplied length
			w.Write(m_length);
		}

		/// <summary>
		/// Counts the id byte, the length byte and the payload; a host name "abc" gives 1 + 1 + 3 =
		/// 5.
		/// </summary>
		internal sealed override int Size
		{
			get { return base.Size + 1 + m_length; }
		}
	}
	
	public sealed class BootpHostNameOption : BootpLengthOption
	{
		private string m_hostName;
	    
		public string HostName { get { return m_hostName; } }

		internal BootpHostNameOption() : base(OptionId.HostName)
		{
		}

		/// <summary>
		/// The length argument is computed before the body runs, so null gives 0 there; the check
		/// then rejects null and empty names with ArgumentException.
		/// </summary>
		public BootpHostNameOption(string hostName) : base(OptionId.HostName, (byte) (hostName == null ? 0 : hostName.Length))
		{
			if ( String.IsNullOrEmpty(hostName) )
			{
				throw new ArgumentException("Host name should be at least 1 byte in length", "hostName");
			}

			m_hostName = hostName;
		}

		internal override void Unmarshal( System.IO.BinaryReader r )
		{
			base.Unmarshal ( r );

			// Reads exactly Length payload bytes as ASCII, keeping the stream on the next option's
			// id.
			m_hostName = System.Text.Encoding.ASCII.GetString(r.ReadBytes(Length));
		}

		internal override void Marshal( System.IO.BinaryWriter w )
		{
			base.Marshal ( w );

			// Writes one ASCII byte per character, matching the length byte taken from the
			// string's length.
			w.Write(System.Text.Encoding.ASCII.GetBytes(m_hostName));
		}
	}

	public sealed class BootpDHCPMessageTypeOption : BootpLengthOption
	{
		public enum MessageType
		{
			Unknown = 0 ,
			DhcpDiscover = 1 ,
			DhcpOffer = 2 ,
			DhcpRequest = 3 ,
			DhcpDecline = 4 ,
			DhcpAck = 5 ,
			DhcpNak = 6 ,
			DhcpRelease = 7 ,
			DhcpInform = 8
		}

		private MessageType m_type;

		public MessageType Type { get { return m_type; } }

		internal BootpDHCPMessageTypeOption() : base(OptionId.DHCPMessageType)
		{
		}

		/// <summary>
		/// The payload is always one byte, so Size is 3.
		/// </summary>
		public BootpDHCPMessageTypeOption(MessageType type) : base(OptionId.DHCPMessageType, 1)
		{
			m_type = type;
		}

		internal override void Unmarshal( System.IO.BinaryReader r )
		{
			base.Unmarshal ( r );

			// Any byte value is cast to MessageType, including values outside the listed members.
			m_type = (MessageType)r.ReadByte();
		}

		internal override void Marshal( System.IO.BinaryWriter w )
		{
			base.Marshal ( w );
			
			w.Write((byte)m_type);
		}
	}
	#endregion
}
