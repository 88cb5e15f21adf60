#region Usings

using System;
using System.Globalization;
using System.Linq;

using Oca.Occ.DataTypes;

#endregion

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    public static class UploadHelpers
    {
        #region Static Methods

        /// <summary>
        ///  Gets a string representation of a size of data in bytes.
        /// </summary>
        public static string GetSizeString(int size)
        {
            // Sizes are rounded to the nearest whole unit by adding half a unit before the integer
            // division, so 1536 bytes gives "2 kB" and 1535 gives "1 kB".
            string result = string.Empty;

            if (size >= GIGABYTE)
            {
                // The addition is done in long because adding half a gigabyte can exceed int for
                // sizes near int.MaxValue, since GIGABYTE is 1073741824 and int.MaxValue is 2147483647.
                result = string.Format(CultureInfo.InvariantCulture, "{0} GB", ((long)size + (GIGABYTE / 2)) / GIGABYTE);
            }
            else if (size >= MEGABYTE)        
            {
                result = string.Format(CultureInfo.InvariantCulture, "{0} MB", (size + (MEGABYTE / 2)) / MEGABYTE);
            }
            else if (size >= KILOBYTE)
            {
                result = string.Format(CultureInfo.InvariantCulture, "{0} kB", (size + (KILOBYTE / 2)) / KILOBYTE);
            }
            else
            {
                result = string.Format(CultureInfo.InvariantCulture, "{0} bytes", (size));
            }

            return result;
        }

        /// <summary>
        /// Gets the size in bytes from a formatted string of the size.
        /// </summary>
        public static int GetSizeBytes(string value)
        {
            // Returns -1 when the input is null, empty, not two space-separated parts, not an
            // integer, or has an unknown unit. Units match case-insensitively, so "10 KB" gives
            // 10240.
            int result = -1;

            if (!string.IsNullOrEmpty(value))
            {
                string[] stringParts = value.Split(' ');

                int intValue = 0;
                if ((stringParts.Length == 2) && int.TryParse(stringParts[0], out intValue))
                {
                    if (string.Compare(stringParts[1], "GB", StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        // The multiplication is done in long, and values that do not fit in an int,
                        // such as 2 GB or more, are held at the int limits so they still sort in order.
                        result = (int)Math.Max(Math.Min((long)intValue * GIGABYTE, int.MaxValue), int.MinValue);
                    }
                    else if (string.Compare(stringParts[1], "MB", StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        result = intValue * MEGABYTE;
                    }
                    else if (string.Compare(stringParts[1], "kB", StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        result = intValue * KILOBYTE;
                    }
                    else if (string.Compare(stringParts[1], "bytes", StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        result = intValue;
                    }

                }
            }

            return result;
        }

        /// <summary>
        /// Converts a hex string to an array of bytes
        /// </summary>
        /// <param name="byteString">
        /// A string of the hex value
        /// </param>
        /// <returns>
        /// An array of bytes
        /// If the string of the hex value is invalid null is returned
        /// </returns>
        public static byte[] StringToByteArray(string byteString)
        {
            byte[] bytes = null;

            if (!string.IsNullOrEmpty(byteString))
            {
                // An odd-length string is padded with a leading zero, so "ABC" becomes "0ABC" and
                // yields two bytes, 0x0A and 0xBC.
                bytes = new byte[(byteString.Length + 1) / 2];
                string evenLengthByteString = byteString;
                if (!IsEven(byteString.Length))
                {
                    evenLengthByteString = "0" + byteString;
                }

                bool expectedFormat = true;
                // The loop runs over every pair even after a bad pair is found. Any invalid pair
                // makes the whole result null.
                for (int i = 0; i < evenLengthByteString.Length / 2; i++)
                {
                    byte byteValue = 0;
                    if (byte.TryParse(evenLengthByteString.Substring(i * 2, 2), System.Globalization.NumberStyles.HexNumber, CultureInfo.InvariantCulture, out byteValue))
                    {
                        bytes[i] = byteValue;
                    }
                    else
                    {
                        expectedFormat = false;
                    }
                }

                if (!expectedFormat)
                {
                    bytes = null;
                }
            }

            return bytes;
        }

        /// <summary>
        /// Converts an array of bytes to a hex string
        /// </summary>
        /// <param name="byteArray">
        /// The array of bytes
        /// </param>
        /// <returns>
        /// A hex string value
        /// </returns>
        public static string ByteArrayToString(byte[] byteArray)
        {
            // Each byte becomes two uppercase hex digits with no separator, so { 0x0A, 0xFF }
            // gives "0AFF". A null array gives an empty string.
            string result = string.Empty;

            if (byteArray != null)
            {
                foreach (byte data in byteArray)
                {
                    result += string.Format(CultureInfo.InvariantCulture, "{0:X2}", data);
                }
            }

            return result;
        }

        /// <summary>
        /// Determines if a number is even
        /// </summary>
        /// <param name="number">
        /// The number to be checked
        /// </param>
        /// <returns>
        /// Returns a flag specifying if the number is even
        /// </returns>
        private static bool IsEven(int number)
        {
            return number % 2 == 0;
        }

        /// <summary>
        /// Converts a MAC address from a byte array to a UInt64.
        /// </summary>
        public static UInt64 MACAddressByteArrayToUInt64(byte[] macAddress)
        {
            // The bytes are read most significant first, so { 0x00, 0x1C, 0x44, 0x01, 0x02, 0x03 }
            // gives 0x001C44010203. More than 8 bytes overflows UInt64 and throws.
            return System.UInt64.Parse(string.Join("", macAddress.Select(b => b.ToString("X2", CultureInfo.InvariantCulture))), 
                System.Globalization.NumberStyles.HexNumber, CultureInfo.InvariantCulture.NumberFormat);
        }

        /// <summary>
        /// Gets the legacy CAP serial number from the CAP serial number.
        /// </summary>
        public static UInt64 GetLegacySerialNumberFromSerialNumber(string serialNumber)
        {
            UInt64 result = 0;

            OcaString serialObject = new OcaString(serialNumber);

            if (!string.IsNullOrEmpty(serialObject.Value))
            {
                // Only the last 16 characters are used, because each contributes 4 bits and 16 of
                // them fill the 64-bit result.
                int endOffset = serialObject.Value.Length;
                int startOffset = 0;

                if (endOffset > 16)
                {
                    startOffset = serialObject.Value.Length - 16;
                    endOffset = 16;
                }

                // Digits map to 0 through 9 and letters A through Z map to 10 through 35. Letters
                // past F carry more than 4 bits and are ORed into the shifted value. Any other
                // character is skipped without a shift.
                foreach (char data in serialObject.Value.ToUpperInvariant().ToCharArray(startOffset, endOffset))
                {
                    if (('0' <= data) && (data <= '9'))
                    {
                        result = result << 4 | (byte)(data - 48);
                    }
                    else if (('A' <= data) && (data <= 'Z'))
                    {
                        result = result << 4 | (byte)((data - 65) + 10);
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Converts a MAC address from a UInt64 to a string.
        /// </summary>
        public static String MACAddressUInt64ToString(UInt64 macAddress)
        {
            byte[] bytes = new byte[6];

            // Only the low 48 bits are used. Bytes are taken least significant first and then
            // reversed, so the string starts with the most significant byte, for example
            // "00:1C:44:01:02:03".
            for (int i = 0; i < bytes.Length; i++)
            {
                bytes[i] = (byte)(macAddress >> (i * 8));
            }
            Array.Reverse(bytes);

            return string.Join(":", bytes.Select(b => b.ToString("X2", CultureInfo.InvariantCulture)));
        }

        /// <summary>
        /// Converts a MAC address from a string to a UInt64.
        /// </summary>
        public static UInt64 MACAddressStringToUInt64(string macAddressString)
        {
            if (macAddressString == null)
            {
                throw new ArgumentNullException("macAddressString");
            }

            UInt64 result = 0;

            // Both '-' and ':' separators are accepted. StringToByteArray returns null for an
            // empty or invalid string, and Array.Reverse then throws.
            macAddressString = macAddressString.Replace("-", "");
            macAddressString = macAddressString.Replace(":", "");
            byte[] macArray = StringToByteArray(macAddressString);
            Array.Reverse(macArray);

            // Reversing first puts the last byte of the string in the lowest 8 bits, so
            // "00:1C:44:01:02:03" gives 0x001C44010203.
            for (int i = 0; i < macArray.Length; i++)
            {
                result = result + ((UInt64)macArray[i] << (i * 8));
            }

            return result;
        }

        /// <summary>
        /// Gets the domain from host name.
        /// </summary>
        public static String GetDomainFromHostName(String host)
        {
            if (host == null)
            {
                throw new ArgumentNullException("host");
            }

            // Everything after the first label is kept, and each kept label gets a trailing dot,
            // so "dev.example.local" gives "example.local.". Empty labels are dropped, and a host
            // with no dot gives "".
            string[] hostSplit = host.Split(new char[] { '.' });

            String domain = "";
            for (int i = 1; i < hostSplit.Length; i++)
            {
                if (!String.IsNullOrEmpty(hostSplit[i]))
                {
                    domain += hostSplit[i];
                    domain += ".";
                }
            }

            return domain;
        }

        /// <summary>
        /// Converts a Hex string to a byte array.
        /// </summary>
        public static byte[] HexStringToByteArray(string hexString)
        {
            byte[] result = null;
            // The regex rejects empty and non-hex strings. An odd length gets a leading zero, since
            // pairs are taken at even indexes.
            if (OnlyHexInString(hexString))
            {
                if (!IsEven(hexString.Length))
                {
                    hexString = "0" + hexString;
                }
                result = Enumerable.Range(0, hexString.Length)
                                  .Where(x => x % 2 == 0)
                                  .Select(x => Convert.ToByte(hexString.Substring(x, 2), 16))
                                  .ToArray();
            }

            return result;
        }

        /// <summary>
        /// Gets the device name from host name.
        /// </summary>
        /// <remarks>
        /// The device name is the part of the host name before the first dot,
        /// e.g. "VS-00-1C-44-1F-2D-43".
        /// </remarks>
        public static string GetDeviceNameFromHostName(string hostName)
        {
            if (hostName == null)
            {
                throw new ArgumentNullException("hostName");
            }

            String deviceName = String.Empty;

            if (hostName.Contains('.'))
            {
                deviceName = hostName.Split(new char[] { '.' })[0];
            }
            else
            {
                deviceName = hostName;
            }

            return deviceName;
        }

        /// <summary>
        /// Gets the mac address string from a hostname
        /// </summary>
        public static String GetMACAddressStringFromHostName(String hostName)
        {
            String firstMACPortion = String.Empty;
            // The first three bytes stay as the prefix. Only the last three bytes come from the
            // host name, and only when the part after the first '-' is exactly six hex characters.
            // Otherwise the last three bytes stay zero.
            byte[] macAddress = { 0x00, 0x1C, 0x44, 0, 0, 0 }; //default for custom CAP
            String secondMACPortion = String.Empty;

            if (!String.IsNullOrEmpty(hostName))
            {
                firstMACPortion = GetDeviceNameFromHostName(hostName);

                if (!String.IsNullOrEmpty(firstMACPortion) && firstMACPortion.Contains('-'))
                {
                    if (firstMACPortion.StartsWith("CAP2", StringComparison.OrdinalIgnoreCase))
                    {
                        //this is a broadcast device and has a separate prefix
                        macAddress = new byte[] { 0x00, 0x1D, 0xC1, 0, 0, 0 };
                    }

                    // Only the second dash-separated field is used, so a name like "X-A1B2C3-..."
                    // supplies A1B2C3.
                    secondMACPortion = firstMACPortion.Split('-')[1];
                    if (secondMACPortion.Length == 6)
                    {
                        byte[] macBytes = HexStringToByteArray(secondMACPortion);
                        if ((macBytes != null) && (macBytes.Length == 3))
                        {
                            for (int i = 0; i < 3; i++)
                            {
                                macAddress[i + 3] = macBytes[i];
                            }
                        }
                    }
                }
            }

            // The bytes are converted to UInt64 and back to get the colon-separated uppercase
            // form.
            return MACAddressUInt64ToString(MACAddressByteArrayToUInt64(macAddress));
        }

        /// <summary>
        /// Checks if only hex in string
        /// </summary>
        private static bool OnlyHexInString(string hexString)
        {
            return System.Text.RegularExpressions.Regex.IsMatch(hexString, @"\A\b[0-9a-fA-F]+\b\Z");
        }

        private static int KILOBYTE = 1024;
        private static int MEGABYTE = KILOBYTE * KILOBYTE;
        private static int GIGABYTE = KILOBYTE * MEGABYTE;
        #endregion
    }

}
