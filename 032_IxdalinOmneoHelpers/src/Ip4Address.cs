using System;
using System.Collections.Generic;
using System.Globalization;

namespace Ixdalin.Omneo.Helpers
{
    /// <summary>
    /// Contains unsigned 32-bit ip address and wrapper functions to hide
    /// the bit-bashing implementation but provide convenience functions
    /// to work with it.
    /// </summary>
    public class Ip4Address
    {
        private const char IPSEPERATOR = '.';

        private uint m_address;

        private static List<uint> m_validNetmasks;

        private static List<uint> m_validEightBitAlignedNetmasks;

        static Ip4Address()
        {
            // All 31 contiguous masks from /1 to /30 plus /31; /0 and /32 are absent, so they
            // never count as valid.
            uint[] validMasks = new uint[]
                {
                    Convert.ToUInt32("10000000000000000000000000000000", 2),
                    Convert.ToUInt32("11000000000000000000000000000000", 2),
                    Convert.ToUInt32("11100000000000000000000000000000", 2),
                    Convert.ToUInt32("11110000000000000000000000000000", 2),
                    Convert.ToUInt32("11111000000000000000000000000000", 2),
                    Convert.ToUInt32("11111100000000000000000000000000", 2),
                    Convert.ToUInt32("11111110000000000000000000000000", 2),
                    Convert.ToUInt32("11111111000000000000000000000000", 2),
                    Convert.ToUInt32("11111111100000000000000000000000", 2),
                    Convert.ToUInt32("11111111110000000000000000000000", 2),
                    Convert.ToUInt32("11111111111000000000000000000000", 2),
                    Convert.ToUInt32("11111111111100000000000000000000", 2),
                    Convert.ToUInt32("11111111111110000000000000000000", 2),
                    Convert.ToUInt32("11111111111111000000000000000000", 2),
                    Convert.ToUInt32("11111111111111100000000000000000", 2),
                    Convert.ToUInt32("11111111111111110000000000000000", 2),
                    Convert.ToUInt32("11111111111111111000000000000000", 2),
                    Convert.ToUInt32("11111111111111111100000000000000", 2),
                    Convert.ToUInt32("11111111111111111110000000000000", 2),
                    Convert.ToUInt32("11111111111111111111000000000000", 2),
                    Convert.ToUInt32("11111111111111111111100000000000", 2),
                    Convert.ToUInt32("11111111111111111111110000000000", 2),
                    Convert.ToUInt32("11111111111111111111111000000000", 2),
                    Convert.ToUInt32("11111111111111111111111100000000", 2),
                    Convert.ToUInt32("11111111111111111111111110000000", 2),
                    Convert.ToUInt32("11111111111111111111111111000000", 2),
                    Convert.ToUInt32("11111111111111111111111111100000", 2),
                    Convert.ToUInt32("11111111111111111111111111110000", 2),
                    Convert.ToUInt32("11111111111111111111111111111000", 2),
                    Convert.ToUInt32("11111111111111111111111111111100", 2),
                    Convert.ToUInt32("11111111111111111111111111111110", 2)
                };

            m_validNetmasks = new List<uint>(validMasks);

            // Only /8, /16 and /24 count as octet-aligned.
            uint[] validMasks8BitAligned = new uint[]
                {
                    Convert.ToUInt32("11111111000000000000000000000000", 2),
                    Convert.ToUInt32("11111111111111110000000000000000", 2),
                    Convert.ToUInt32("11111111111111111111111100000000", 2)
                };

            m_validEightBitAlignedNetmasks = new List<uint>(validMasks8BitAligned);
        }

        public byte this[int i]
        {
            get
            {
                return (byte)(m_address >> ((3 - i) * 8));
            }

            set
            {
                // Clears the target octet and ORs the new one in; for i = 1 the mask is
                // 0x00FF0000.
                uint mask = (uint)255 << ((3 - i) * 8);
                uint currentValue = ((uint)value << ((3 - i) * 8));

                m_address = m_address & ~mask;
                m_address = m_address | currentValue;
            }
        }

        /// <summary>
        /// Default Constructor 
        /// </summary>
        public Ip4Address()
        {
        }

        /// <summary>
        /// Constructor. Use the given byte values for branch, subnet, device and network and
        /// return a Ip4Address.
        /// </summary>
        /// <param name="b0">The first byte value to use.</param>
        /// <param name="b1">The second byte value to use.</param>
        /// <param name="b2">The third byte value to use.</param>
        /// <param name="b3">The fourth byte value to use.</param>
        public Ip4Address(byte b0, byte b1, byte b2, byte b3)
            :
                this(((uint)b0 << 24) | ((uint)b1 << 16) | ((uint)b2 << 8) | (uint)b3)
        {
        }

        /// <summary>
        /// Constructor. Use the given ip address adn return a IP4 Address.
        /// </summary>
        /// <param name="address">The ip address to use.</param>
        private Ip4Address(uint address)
        {
            m_address = address;
        }

        /// <summary>
        /// Convert a given ip adress into its components
        /// and use these to create an IP4 address and return
        /// a boolean if this was succesful.
        /// </summary>
        /// <remarks>Can throw exceptions, but we want to catch them and
        /// return them as a boolean.</remarks>
        /// <param name="ipAddress">The ip address to create as a string.</param>
        /// <param name="address">The IP4 address that is created.</param>
        /// <returns>True if succesful, false if not.</returns>
        public static bool TryParse(string ipAddress, out Ip4Address address)
        {
            bool succesful = false;
            // Output is null on failure; an empty or null string still succeeds with 0.0.0.0.
            address = null;

            // We parse a given ip address, convert it
            // into 4 different uint's, and then perform a
            // bitwise moves left to create a single 32bit
            // address recorded in the Ip4Address class.
            try
            {
                address = Parse(ipAddress);

                // reference not equal is used instead of != operator because of the overloaded equal operators
                succesful = !(null == address);
            }
            catch (FormatException)
            {
                // One or more invalid characters in the expected number
                // or its length is larger than the maximum size of the address.
            }
            catch (OverflowException)
            {
                // String is larger than maxuint or smaller than minuint.
            }

            return succesful;
        }

        /// <summary>
        /// Checks if an ip address is configured or not. 
        /// </summary>
        /// <param name="ipAddress">The ip address to check.</param>
        /// <returns>True if the ip address is empty, false if not.</returns>
        public static bool IsEmpty(string ipAddress)
        {
            bool isEmpty = true;
            if (!string.IsNullOrEmpty(ipAddress))
            {
                isEmpty = false;
                Ip4Address ip4Address = null;
                if (Ip4Address.TryParse(ipAddress, out ip4Address))
                {
                    isEmpty = (ip4Address[0] == 0) &&
                              (ip4Address[1] == 0) &&
                              (ip4Address[2] == 0) &&
                              (ip4Address[3] == 0);
                }
            }

            return isEmpty;
        }

        /// <summary>
        /// Parses a ip address into a Ip4Address class.
        /// </summary>
        /// <param name="ipAddress">The ip address to parse.</param>
        /// <returns>A reference to the ip address that is parsed.</returns>
        public static Ip4Address Parse(string ipAddress)
        {
            Ip4Address address = null;
            if (!string.IsNullOrEmpty(ipAddress))
            {
                // Split keeps empty parts, so "1..2.3" gives four parts and the empty one makes
                // byte.Parse throw FormatException.
                string[] parts = ipAddress.Split(new char[] { Ip4Address.IPSEPERATOR });
                if (parts.Length == 4)
                {
                    // Each part must fit a byte; "256" raises OverflowException, which TryParse
                    // turns into false.
                    address = new Ip4Address(
                                             ((uint)byte.Parse(parts[0], CultureInfo.InvariantCulture) << 24) |
                                             ((uint)byte.Parse(parts[1], CultureInfo.InvariantCulture) << 16) |
                                             ((uint)byte.Parse(parts[2], CultureInfo.InvariantCulture) << 8) |
                                              (uint)byte.Parse(parts[3], CultureInfo.InvariantCulture)
                                );
                }
            }
            else
            {
                // Create an empty address
                address = new Ip4Address(0);
            }

            return address;
        }

        /// <summary>
        /// Performs a check if a DHCP server over PoE range is valid.
        /// </summary>
        /// <param name="start">The start of the DHCP range.</param>
        /// <param name="end">The end of the DHCP range.</param>
        /// <returns>True if the DHCP range is valid, false if not.</returns>
        public static bool IsValidDHCPRange(Ip4Address start, Ip4Address end)
        {
            bool valid = false;

            // Both ends must be ordered and neither may be loopback, multicast, zero-leading or
            // link-local.
            if (start != null &&
                end != null &&
                start <= end &&
                !start.IsLoopBackAddress() &&
                !start.IsMultiCastAddress() &&
                !start.IsReservedAddress() &&
                !end.IsLoopBackAddress() &&
                !end.IsMultiCastAddress() &&
                !end.IsReservedAddress())
            {
                // real logic for valid is negation of invalid..
                valid = true;
                // check if valid class and class in between the range
                if (start[0] < 127 && end[0] > 127)
                {
                    valid = false;
                }

                // check if valid class and class in between the range
                if (valid && start[0] < 224 && end[0] > 239)
                {
                    valid = false;
                }

                // check if valid class and class in between the range
                if (valid && start < new Ip4Address(169, 254, 0, 0) && end > new Ip4Address(169, 254, 255, 255))
                {
                    valid = false;
                }

            }

            return valid;
        }

        #region Operator Support

        /// <summary>
        /// Provides support for usages of the increment operator.
        /// </summary>
        /// <param name="x">The value to increment.</param>
        /// <returns>Returns a incremented IP4Address.</returns>
        public static Ip4Address operator ++(Ip4Address x)
        {
            return new Ip4Address(x.m_address + 1);
        }

        /// <summary>
        /// Supports greater then operator for Ip4Addresses.
        /// </summary>
        /// <remarks>
        /// Prevents the use of the Ip4Address object if one of the object is null.
        /// </remarks>
        /// <param name="x">The value on the left side.</param>
        /// <param name="y">The value on the right side.</param>
        /// <returns>True if x is greater than y, false if not. </returns>
        public static bool operator >(Ip4Address x, Ip4Address y)
        {
            // These null tests use the overloaded comparison only for == which is not overloaded
            // here, so they are reference checks.
            if (x == null || y == null)
            {
                throw new FormatException("Invalid address");
            }

            return x.m_address > y.m_address;
        }

        /// <summary>
        /// Supports greater then or equals operator for Ip4Addresses
        /// </summary>
        /// <remarks>
        /// Prevents the use of the Ip4Address object if one of the object is null.
        /// </remarks>
        /// <param name="x">The value on the left side.</param>
        /// <param name="y">The value on the right side.</param>
        /// <returns>True if x is greater than or equal to y, false if not. </returns>
        public static bool operator >=(Ip4Address x, Ip4Address y)
        {
            if (x == null || y == null)
            {
                throw new FormatException("Invalid address");
            }

            return x.m_address >= y.m_address;
        }

        /// <summary>
        /// Supports less then operator for Ip4Addresses
        /// </summary>
        /// <remarks>
        /// Prevents the use of the Ip4Address object if one of the object is null.
        /// </remarks>
        /// <param name="x">The value on the left side.</param>
        /// <param name="y">The value on the right side.</param>
        /// <returns>True if x is less than y, false if not. </returns>
        public static bool operator <(Ip4Address x, Ip4Address y)
        {
            if (x == null || y == null)
            {
                throw new FormatException("Invalid address");
            }

            return x.m_address < y.m_address;
        }

        /// <summary>
        /// Supports less then or equals operator for Ip4Addresses
        /// </summary>
        /// <remarks>
        /// Prevents the use of the Ip4Address object if one of the object is null.
        /// </remarks>
        /// <param name="x">The value on the left side.</param>
        /// <param name="y">The value on the right side.</param>
        /// <returns>True if x is less than or equal to y, false if not. </returns>
        public static bool operator <=(Ip4Address x, Ip4Address y)
        {
            if (x == null || y == null)
            {
                throw new FormatException("Invalid address");
            }

            return x.m_address <= y.m_address;
        }

        /// <summary>
        /// Supports '&' operator for Ip4Addresses
        /// </summary>
        /// <remarks>
        /// Prevents the use of the Ip4Address object if one of the object is null.
        /// </remarks>
        /// <param name="x">The value on the left side.</param>
        /// <param name="y">The value on the right side.</param>
        /// <returns>The left value bitwise AND the right value as an Ip4Address </returns>
        public static Ip4Address operator &(Ip4Address x, Ip4Address y)
        {
            if (x == null || y == null)
            {
                throw new FormatException("Invalid address");
            }

            return new Ip4Address(x.m_address & y.m_address);
        }

        /// <summary>
        /// Supports '|' operator for Ip4Addresses
        /// </summary>
        /// <remarks>
        /// Prevents the use of the Ip4Address object if one of the object is null.
        /// </remarks>
        /// <param name="x">The value on the left side.</param>
        /// <param name="y">The value on the right side.</param>
        /// <returns> The left value bitwise OR the right value as an Ip4Address </returns>
        public static Ip4Address operator |(Ip4Address x, Ip4Address y)
        {
            if (x == null || y == null)
            {
                throw new FormatException("Invalid address");
            }

            return new Ip4Address(x.m_address | y.m_address);
        }

        /// <summary>
        /// Supports '~' Bitwise Complement operator for Ip4Addresses
        /// </summary>
        /// <remarks>
        /// Prevents the use of the Ip4Address object if one of the object is null.
        /// </remarks>
        /// <param name="x">The value on the left side.</param>
        /// <returns> Bitwise Complement of the value as an Ip4Address </returns>
        public static Ip4Address operator ~(Ip4Address x)
        {
            if (x == null)
            {
                throw new FormatException("Invalid address");
            }

            return new Ip4Address(~x.m_address);
        }

        #endregion Operator Support


        #region Public Functions

        /// <summary>
        /// Performs a shallow copy of an address and returns a
        /// new instance of an Ip4Address.
        /// </summary>
        /// <returns>A copy of an Ip4Address address.</returns>
        public Ip4Address Clone()
        {
            return new Ip4Address(m_address);
        }

        /// <summary>
        /// Performs a check if an ip4 subnet mask is valid or not.
        /// </summary>
        /// <returns>True is subnet mask is valid, false if not.</returns>
        public bool IsValidNetmask()
        {
            return m_validNetmasks.Contains(m_address);
        }

        /// <summary>
        /// Performs a check if an ip4 subnet mask is valid for the Omneo 
        /// Radio Session Protocol (RSP).
        /// </summary>
        /// <returns>True if mask is valid, false if not.</returns>
        public bool IsValidEightBitAlignedNetmask()
        {
            return m_validEightBitAlignedNetmasks.Contains(m_address);
        }

        /// <summary>
        /// Performs a check if the Ip4address is a loopback address.
        /// </summary>
        /// <returns>True if it is a loopback address, false if it is not.</returns>
        public bool IsLoopBackAddress()
        {
            // First byte is in the range of 127.
            return this[0] == 127;
        }

        /// <summary>
        /// Performs a check if the Ip4address is a multicast address.
        /// </summary>
        /// <returns>True if it is a multcast address, false if it is not.</returns>
        public bool IsMultiCastAddress()
        {
            // First byte is in the range 224-239.
            return this[0] >= 224 && this[0] <= 239;
        }

        /// <summary>
        /// Performs a check if the Ip4address is a reserved address.
        /// </summary>
        /// <returns>True if it is a reserved address, false if it is not.</returns>
        public bool IsReservedAddress()
        {
            // First byte is zero or first 2 bytes are 169, 254.
            return this[0] == 0|| (this[0] == 169 && this[1] == 254);
        }

        #endregion Public Functions

        #region Base Class Overrides

        /// <summary>
        /// Compares two addresses and checks if it is the same already.
        /// </summary>
        /// <param name="obj">An object to compare with.</param>
        /// <returns>True if the objects are equals, false if they are not.</returns>
        public override bool Equals(object obj)
        {
            bool equals = false;
            Ip4Address compare = obj as Ip4Address;

            if (compare != null)
            {
                equals = (compare.m_address == m_address);
            }

            return equals;
        }

        /// <summary>
        /// Calculates a hash value for the IP address.
        /// </summary>
        /// <returns>An int representing the hashcode of the address.</returns>
        public override int GetHashCode()
        {
            return m_address.GetHashCode();
        }

        /// <summary>
        /// Converts an Ip address into a string format.
        /// </summary>
        /// <returns>The Ip Address as a string.</returns>
        public override string ToString()
        {
            return string.Join((new string(Ip4Address.IPSEPERATOR, 1)), new byte[] { this[0], this[1], this[2], this[3] });
        }

        #endregion Base Class Overrides
    }
}
