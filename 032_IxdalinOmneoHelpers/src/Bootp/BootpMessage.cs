/*
 * Models a fixed 300-byte BOOTP message and converts it to and from bytes. Create reads the first
 * byte to choose a request or reply subclass. Unmarshal then reads the remaining fields in wire
 * order through the abstract Set methods, so each subclass keeps only the fields its message type
 * carries and returns zero or null for the rest. GetMarshalledData writes the fields back in the
 * same order through Marshal, padding the text, hardware-address and vendor areas to their fixed
 * widths. Zero or broadcast IP addresses read from the wire become null, and null addresses are
 * written as four zero bytes.
 */
using System;
using System.Net;
using System.Net.NetworkInformation;
using System.IO;
using Oca.HostInterface.Interfaces;

namespace Ixdalin.Omneo.Helpers.Bootp
{
	public abstract class BootpMessage
	{
		public enum MessageType
		{
			BOOTP_UNKNOWN = 0,
			BOOTP_REQUEST = 1,
			BOOTP_REPLY = 2
		}

		public enum HardwareType
		{
			Unknown = 0x0 ,
			Ethernet = 0x01 ,
			ExperimentalEthernet = 0x02 ,
			AmateurRadioAX25 = 0x03 ,
			ProteonProNETTokenRing = 0x04 ,
			Chaos = 0x05 ,
			IEEE802Networks = 0x06 ,
			ARCNET = 0x07 ,
			Hyperchannel = 0x08 ,
			Lanstar = 0x09 ,
			AutonetShortAddress = 0x0A ,
			LocalTalk = 0x0B ,
			LocalNet = 0x0C ,
			UltraLink = 0x0D ,
			SMDS = 0x0E ,
			FrameRelay = 0x0F ,
			AsynchronousTransmissionMode1 = 0x10 ,
			HDLC = 0x11 ,
			FibreChannel = 0x12 ,
			AsynchronousTransmissionMode2 = 0x13 ,
			SerialLine = 0x14 ,
			SynchronousTransmissionMode3 = 0x15 ,
			/// <summary>
			/// Alias of the last listed type that marks the upper bound Unmarshal accepts; a
			/// hardware-type byte of 0x16 or more throws InvalidDataException.
			/// </summary>
			HighestKnown = 0x15 ,
		}

		[Flags]
		public enum MessageFlags
		{
			/// <summary>
			/// Only the top bit of the 16-bit flags field is defined; Marshal masks all other bits
			/// away, so flags 0x8001 are written as 0x8000.
			/// </summary>
			BOOTP_BROADCAST = 0x8000 ,
			ALL_VALID_FLAGS = BOOTP_BROADCAST
		}
		
		/// <summary>
		/// The field widths add up to this size: type, hardware type, length and hops take 1 byte
		/// each, the id 4 bytes and seconds plus flags 2 bytes each (12 so far). Four 4-byte
		/// addresses bring it to 28, the 16-byte hardware address to 44, the 64-byte server name to
		/// 108, the 128-byte file name to 236 and the 64 vendor bytes to 300.
		/// </summary>
		private const int BOOTP_MESSAGE_SIZE = 300;
		private const int CLIENT_HARDWARE_ADDRESS_LENGTH = 16;
		private const int SERVER_HOST_NAME_LENGTH = 64;
		private const int BOOT_FILE_NAME_LENGTH = 128;
		private const int IP_ADDRESS_LENGTH = 4;
		
		/// <summary>
		/// Four zero bytes, written for any null address and compared against in IsUnknownAddress.
		/// </summary>
		private readonly byte[] UNKNOWN_ADDRESS = new byte[IP_ADDRESS_LENGTH];

        private MessageType m_messageType;
		private HardwareType m_hardwareType;
		private long m_transactionId;
		private MessageFlags m_flags;
        private PhysicalAddress m_hardwareAddress;
		private BootpVendorOptions m_vendorOptions;

		/// <summary>
		/// Fields whose presence depends on the message type; each subclass returns either its
		/// stored value or a fixed zero or null.
		/// </summary>
		public abstract byte Hops { get; }
		public abstract int SecondsBooting { get; }
        public abstract IPAddress ClientAddress { get; }
        public abstract IPAddress AssignedClientAddress { get; }
        public abstract IPAddress ServerAddress { get; }
        public abstract IPAddress GatewayAddress { get; }
		public abstract string ServerHostName { get; }
		public abstract string BootFileName { get; }
		
		public MessageType Type { get { return m_messageType; } }
		public HardwareType HardwareAddressType { get { return m_hardwareType; } }
		public long TransactionId { get { return m_transactionId; } }
		public MessageFlags Flags { get { return m_flags; } }
        public PhysicalAddress HardwareAddress { get { return m_hardwareAddress; } }
		public BootpVendorOptions VendorOptions
		{
			get { return m_vendorOptions; }
			set { m_vendorOptions = value; }
		}

		#region Internal interface to set common (private) members from factory methods
		/// <summary>
		/// Called by Unmarshal for type-specific fields; a subclass whose message type does not
		/// carry the field discards the value.
		/// </summary>
		protected abstract void SetHops(byte hops);
		protected abstract void SetSecondsBooting(int secondsBooting);
        protected abstract void SetClientAddress(IPAddress address);
        protected abstract void SetAssignedClientAddress(IPAddress address);
        protected abstract void SetServerAddress(IPAddress address);
        protected abstract void SetGatewayAddress(IPAddress address);
		protected abstract void SetServerHostName(string hostName);
		protected abstract void SetBootFileName(string fileName);
		#endregion
		
	    protected BootpMessage( MessageType t )
		{
			m_messageType = t;
		}

		protected BootpMessage ( MessageType t, HardwareType hardwareType, long transactionId, MessageFlags flags, PhysicalAddress hardwareAddress )
		{
			m_messageType = t;
			m_hardwareType = hardwareType;
			m_transactionId = transactionId;
			m_flags = flags;
			m_hardwareAddress = hardwareAddress;
		}

		/// <summary>
		/// The writer's MemoryStream wraps this array, so the bytes Marshal writes land directly in
		/// the returned buffer.
		/// </summary>
		public byte[] GetMarshalledData()
		{
			byte[] bytes = new byte[BOOTP_MESSAGE_SIZE];
			BootpBinaryWriter writer = new BootpBinaryWriter (bytes);

			Marshal (writer);

			writer.Close ();

			return bytes;
		}

		/// <summary>
		/// Expects the reader to be positioned just after the message-type byte, which Create has
		/// already consumed.
		/// </summary>
		private void Unmarshal(BootpBinaryReader r)
		{           			
			m_hardwareType = (HardwareType)r.ReadByte();
			if ( HardwareType.Unknown > m_hardwareType || HardwareType.HighestKnown < m_hardwareType )
			{
				throw new InvalidDataException("Unknown hardware type");
			}
			
			// Tells how many of the 16 hardware-address bytes are real; for example, a length of 6
			// reads 6 bytes below and skips the other 10.
			byte addressLength = r.ReadByte();
			if ( CLIENT_HARDWARE_ADDRESS_LENGTH < addressLength )
			{
				throw new InvalidDataException("Hardware address length too large");
			}
			
			// Hops, seconds and the four addresses go through virtual setters. A reply therefore
			// drops hops, seconds and the client address, and a request keeps only hops, seconds
			// and the client address.
			SetHops(r.ReadByte());
			
			// The 32-bit id is read in network order by the reader's override and widened into the
			// long field.
			m_transactionId = r.ReadUInt32();
		    
            SetSecondsBooting(r.ReadUInt16());

			m_flags = (MessageFlags) r.ReadUInt16();

			byte[] addressBytes = r.ReadBytes(IP_ADDRESS_LENGTH);
			if ( IsUnknownAddress (addressBytes) || IPAddress.Broadcast.Equals(new IPAddress(addressBytes)) )
			{
				SetClientAddress(null);
			}
			else
			{
				SetClientAddress(new IPAddress(addressBytes));
			}

			addressBytes = r.ReadBytes(IP_ADDRESS_LENGTH);
			if ( IsUnknownAddress (addressBytes) || IPAddress.Broadcast.Equals(new IPAddress(addressBytes)) )
			{
				SetAssignedClientAddress(null);
			}
			else
			{
				SetAssignedClientAddress(new IPAddress(addressBytes));
			}

			addressBytes = r.ReadBytes(IP_ADDRESS_LENGTH);
			if ( IsUnknownAddress (addressBytes) || IPAddress.Broadcast.Equals(new IPAddress(addressBytes)) )
			{
				SetServerAddress(null);
			}
			else
			{
				SetServerAddress(new IPAddress(addressBytes));
			}

			addressBytes = r.ReadBytes(IP_ADDRESS_LENGTH);
			if ( IsUnknownAddress (addressBytes) || IPAddress.Broadcast.Equals(new IPAddress(addressBytes)) )
			{
				SetGatewayAddress(null);
			}
			else
			{
				SetGatewayAddress(new IPAddress(addressBytes));
			}

			// Only addressLength bytes form the PhysicalAddress; a length of zero gives an empty
			// address.
			m_hardwareAddress = new PhysicalAddress (r.ReadBytes(addressLength));

			// Skip unused bytes of the client hardware address
			r.ReadBytes(CLIENT_HARDWARE_ADDRESS_LENGTH - addressLength);

			// Each string read consumes its full field width to keep the reader aligned, and an
			// empty field yields null.
			SetServerHostName(r.ReadString(SERVER_HOST_NAME_LENGTH));
			SetBootFileName(r.ReadString(BOOT_FILE_NAME_LENGTH));

			// The vendor area occupies the last 64 bytes, and a fresh object replaces any options
			// set earlier.
			m_vendorOptions = new BootpVendorOptions();
			m_vendorOptions.Unmarshal(r);
		}

		private void Marshal(BootpBinaryWriter w)
		{
			// Writes the fields in exactly the order Unmarshal reads them, starting with the type
			// byte that Create reads first.
			w.Write((byte)Type);
			w.Write((byte)HardwareAddressType);
			
			// HardwareAddress must be set. Its byte count becomes the length field and decides the
			// zero padding written after it: 6 bytes, for example, are followed by 10 zeros.
			byte[] hardwareAddress = HardwareAddress.GetAddressBytes();
			w.Write((byte)hardwareAddress.Length);

			w.Write(Hops);

			// These casts keep only the low 32 and low 16 bits, matching the field widths.
			w.Write((uint)TransactionId);
			w.Write((ushort)SecondsBooting);

			// Mask undefined bits from flags
			w.Write((ushort)((int)Flags & (int)MessageFlags.ALL_VALID_FLAGS));

			// A null address is written as four zero bytes, which Unmarshal turns back into null.
			if( ClientAddress != null )
			{
				w.Write(ClientAddress.GetAddressBytes());
			}
			else
			{
				w.Write(UNKNOWN_ADDRESS);
			}
			
			if ( AssignedClientAddress != null )
			{
				w.Write(AssignedClientAddress.GetAddressBytes());
			}
			else
			{
				w.Write(UNKNOWN_ADDRESS);
			}
			
			if ( ServerAddress != null )
			{
				w.Write(ServerAddress.GetAddressBytes());
			}
			else
			{
				w.Write(UNKNOWN_ADDRESS);
			}
			
			if ( GatewayAddress != null )
			{
				w.Write(GatewayAddress.GetAddressBytes());
			}
			else
			{
				w.Write(UNKNOWN_ADDRESS);
			}
			
			w.Write(hardwareAddress);
			byte[] bytes = new byte[CLIENT_HARDWARE_ADDRESS_LENGTH - hardwareAddress.Length];
			Array.Clear(bytes, 0, bytes.Length);
			w.Write(bytes);

			// These are reply fields. A request returns null for both, so both areas are written
			// as 64 and 128 zero bytes.
			w.Write(ServerHostName, SERVER_HOST_NAME_LENGTH);
			w.Write(BootFileName, BOOT_FILE_NAME_LENGTH);

			// A missing vendor-options object writes 64 zero bytes, the same as an empty one.
			if( m_vendorOptions == null )
			{
				w.Write(BootpVendorOptions.EMPTY_OPTIONS);
			}
			else
			{
				m_vendorOptions.Marshal(w);
			}
		}

		/// <summary>
		/// Returns true only for a four-byte array whose bytes all match UNKNOWN_ADDRESS. The
		/// loop's update step compares byte i before advancing and stops at the first mismatch.
		/// </summary>
		private bool IsUnknownAddress(byte[] address)
		{
			bool unknownAddress = address.Length == UNKNOWN_ADDRESS.Length;
			for ( int i = 0;  unknownAddress && i < UNKNOWN_ADDRESS.Length;  unknownAddress = address[i] == UNKNOWN_ADDRESS[i], i++ )
			{
			}

			return unknownAddress;
		}

		/// <summary>
		/// Returns null for null input, input of two bytes or fewer, an unknown message-type byte,
		/// a truncated buffer or invalid field values; the last two cases are also logged.
		/// </summary>
		public static BootpMessage Create(byte[] data)
		{
			BootpMessage message = null;
			if ( data != null && data.Length > 2 )
			{
				try
				{
					BootpBinaryReader r = new BootpBinaryReader(data);
					// The first byte chooses the subclass, and the same reader then continues from
					// byte 1 in Unmarshal.
					switch ( (MessageType)r.ReadByte() )
					{
						case MessageType.BOOTP_REQUEST:
							message = new BootpRequestMessage();
							break;

						case MessageType.BOOTP_REPLY:
							message = new BootpReplyMessage();
							break;

						default:
							break;
					}

					if ( message != null )
					{
						message.Unmarshal(r);
					}
					r.Close();
				}
				catch ( EndOfStreamException )
				{
                    // Reading past the end of data lands here; for example, a 100-byte buffer runs
                    // out before the 300-byte layout is complete.
                    OcfHostInterface.LogError("Incomplete message received");
					message = null;
				}
				catch ( InvalidDataException )
				{
                    OcfHostInterface.LogError("Invalid message received");
					message = null;
				}
			}
			return message;
		}
	}

	/// <summary>
	/// Request side: stores hops, seconds and the client address. The other fields read back as
	/// null, and their setters ignore input.
	/// </summary>
	public class BootpRequestMessage : BootpMessage
	{
		private byte m_nrHops;
		private int m_secondsBooting;
        private IPAddress m_clientAddress;
		
		public override byte Hops { get { return m_nrHops; } }
		public override int SecondsBooting { get { return m_secondsBooting; } }
        public override IPAddress ClientAddress { get { return m_clientAddress; } }
        public override IPAddress AssignedClientAddress { get { return null; } }
        public override IPAddress ServerAddress { get { return null; } }
        public override IPAddress GatewayAddress { get { return null; } }
		public override string ServerHostName { get { return null; } }
		public override string BootFileName { get { return null; } }
		
		public BootpRequestMessage() : base(MessageType.BOOTP_REQUEST)
		{
		}

		public BootpRequestMessage(HardwareType hardwareType, long transactionId, MessageFlags flags, PhysicalAddress hardwareAddress, byte nrHops, int secondsBooting, IPAddress clientAddress) : base (MessageType.BOOTP_REQUEST, hardwareType, transactionId, flags, hardwareAddress)
		{
			m_nrHops = nrHops;
			m_secondsBooting = secondsBooting;
			m_clientAddress = clientAddress;
		}

		#region Interface implementations for messageType-specific members
		protected override void SetHops(byte hops)
		{
			m_nrHops = hops;
		}

		protected override void SetSecondsBooting (int secondsBooting)
		{
			m_secondsBooting = secondsBooting;
		}

		protected override void SetClientAddress (IPAddress address)
		{
			m_clientAddress = address;
		}

		protected override void SetAssignedClientAddress (IPAddress address)
		{
		}

        protected override void SetServerAddress(IPAddress address)
		{
		}

        protected override void SetGatewayAddress(IPAddress address)
		{
		}

		protected override void SetServerHostName(string hostName)
		{
		}

		protected override void SetBootFileName(string fileName)
		{
		}
		#endregion
	}



	/// <summary>
	/// Reply side: stores the assigned, server and gateway addresses plus the two strings. Hops and
	/// seconds read as 0 and the client address as null.
	/// </summary>
	public class BootpReplyMessage : BootpMessage
	{
        private IPAddress m_assignedClientAddress;
        private IPAddress m_serverAddress;
        private IPAddress m_gatewayAddress;
		private string m_serverHostName;
		private string m_bootFileName;

		public override byte Hops { get { return 0; } }
		public override int SecondsBooting { get { return 0; } }
        public override IPAddress ClientAddress { get { return null; } }
        public override IPAddress AssignedClientAddress { get { return m_assignedClientAddress; } }
        public override IPAddress ServerAddress { get { return m_serverAddress; } }
        public override IPAddress GatewayAddress { get { return m_gatewayAddress; } }
		public override string ServerHostName { get { return m_serverHostName; } }
		public override string BootFileName { get { return m_bootFileName; } }
		
		public BootpReplyMessage() : base(MessageType.BOOTP_REPLY)
		{
		}

		public BootpReplyMessage(HardwareType hardwareType, long transactionId, MessageFlags flags, PhysicalAddress hardwareAddress,IPAddress assignedClientAddress, IPAddress serverAddress, IPAddress gatewayAddress, string serverHostName, string bootFileName) : base (MessageType.BOOTP_REPLY, hardwareType, transactionId, flags, hardwareAddress)
		{
			m_assignedClientAddress = assignedClientAddress;
			m_serverAddress = serverAddress;
			m_gatewayAddress = gatewayAddress;
			m_serverHostName = serverHostName;
			m_bootFileName = bootFileName;
		}

		#region Interface implementations for messageType-specific members
		protected override void SetHops(byte hops)
		{
		}

		protected override void SetSecondsBooting(int secondsBooting)
		{
		}

        protected override void SetClientAddress(IPAddress address)
		{
		}

        protected override void SetAssignedClientAddress(IPAddress address)
		{
			m_assignedClientAddress = address;
		}

        protected override void SetServerAddress(IPAddress address)
		{
			m_serverAddress = address;
		}

        protected override void SetGatewayAddress(IPAddress address)
		{
			m_gatewayAddress = address;
		}

		protected override void SetServerHostName(string hostName)
		{
			m_serverHostName = hostName;
		}

		protected override void SetBootFileName(string fileName)
		{
			m_bootFileName = fileName;
		}
		#endregion
	}
}
