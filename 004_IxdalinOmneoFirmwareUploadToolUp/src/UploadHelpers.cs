using System;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// The Upload Helpers class contains static methods that assist the firmware uploader.
    /// </summary>
    public static class UploadHelpers
    {

        private static int KILOBYTE = 1024;
        private static int MEGABYTE = KILOBYTE * KILOBYTE;
        /// <summary>
        /// Each unit is 1024 times the one before, so GIGABYTE is 1024 * 1024 * 1024 = 1073741824,
        /// which still fits in an int.
        /// </summary>
        private static int GIGABYTE = KILOBYTE * MEGABYTE;

        /// <summary>
        /// Returns the size rounded to the nearest whole unit, e.g. 1536 gives "2 kB" and 1048575
        /// gives "1024 kB" because the unit is picked before rounding. Values below 1024, including
        /// negative ones, are shown in bytes.
        /// </summary>
        public static string GetSizeString(int size)
        {
            string sizeString = string.Empty;

            if (size >= UploadHelpers.GIGABYTE)
            {
                // Adding half a unit before the integer division rounds to the nearest unit
                // instead of truncating. The sum is taken in long, as it can exceed int for sizes
                // near int.MaxValue.
                sizeString = string.Format(CultureInfo.InvariantCulture, "{0} {1}", ((long)size + UploadHelpers.GIGABYTE / 2) / UploadHelpers.GIGABYTE, "GB");
            }
            else if (size >= UploadHelpers.MEGABYTE)
            {
                sizeString = string.Format(CultureInfo.InvariantCulture, "{0} {1}", (size + UploadHelpers.MEGABYTE / 2) / UploadHelpers.MEGABYTE, "MB");
            }
            else if (size >= UploadHelpers.KILOBYTE)
            {
                sizeString = string.Format(CultureInfo.InvariantCulture, "{0} kB", (size + UploadHelpers.KILOBYTE / 2) / UploadHelpers.KILOBYTE);
            }
            else
            {
                sizeString = string.Format(CultureInfo.InvariantCulture, "{0} bytes", size);
            }

            return sizeString;
        }

        /// <summary>
        /// This method converts a byte string to a byte array
        /// </summary>
        /// <param name="byteString">The string to convert to a byte array</param>
        /// <returns>The converted byte array</returns>
        public static byte[] StringToByteArray(string byteString)
        {
            byte[] byteArray = null;

            if(false == String.IsNullOrEmpty(byteString))
            {
                // The length is rounded up so an odd digit count still gets a byte for its leading
                // digit, e.g. "ABC" needs 2 bytes.
                byteArray = new byte[(byteString.Length + 1) / 2];
                //make sure we have an even number of bytes
                string byteStringToUse = byteString;
                if (false == UploadHelpers.IsEven(byteString.Length))
                {
                    // A leading zero makes the pairing start at the first character, so "ABC" is
                    // read as "0A" and "BC".
                    byteStringToUse = "0" + byteString;
                }

                // convert the string to an array of bytes

                bool convert = true;
                // Parsing goes on after a bad pair, but any single failure makes the whole result
                // null. A null or empty input also returns null.
                for (int i = 0; i < byteStringToUse.Length / 2; i++)
                {
                    byte byteInt = 0;
                    if (Byte.TryParse(byteStringToUse.Substring(i * 2, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out byteInt))
                    {
                        byteArray[i] = byteInt;
                    }
                    else
                    {
                        // we failed so don't convert anything and return null
                        convert = false;
                    }
                }

                if (false == convert)
                {
                    byteArray = null;
                }
            }

            return byteArray;
        }

        public static string ByteArrayToString(byte[] byteArray)
        {
            string retVal = String.Empty;

            if (null != byteArray)
            {
                foreach (byte byteVal in byteArray)
                {
                    // Each byte becomes two upper-case hex digits, e.g. { 0x0A, 0xFF } gives
                    // "0AFF". A null array gives an empty string.
                    retVal = retVal + String.Format(CultureInfo.InvariantCulture, "{0:X2}", byteVal);
                }
            }

            return retVal;
        }

        private static bool IsEven(int number)
        {
            return (0 == number % 2);
        }

        /// <summary>
        /// This method tries to convert the mac address value from a byte array to UInt64
        /// </summary>
        /// <param name="macAddress">The bytes representing the mac address value</param>
        /// <returns>The mac address as a UInt64 value</returns>
        /// <exception cref="System.FormatException">Thrown if the string cannot be converted</exception>
        /// <exception cref="System.OverflowException">Thrown if the string value is too large for the given UInt64 type</exception>
        public static UInt64 MACAddressByteArrayToUInt64(byte[] macAddress)
        {
            // The bytes are read most significant first, so { 0x00, 0x1C, 0x44, 0x01, 0x02, 0x03 }
            // gives 0x001C44010203. More than 8 bytes overflows UInt64, and an empty array gives
            // an empty string, which fails to parse.
            string macAddressString = string.Join("", macAddress.Select(b => b.ToString("X2", CultureInfo.InvariantCulture)));
            UInt64 retVal = UInt64.Parse(macAddressString, NumberStyles.HexNumber, CultureInfo.InvariantCulture.NumberFormat);
            return retVal;
        }

        /// <summary>
        /// Only the last 16 characters are used, because 16 hex digits fill a UInt64. Characters
        /// other than 0-9 and A-Z are skipped.
        /// </summary>
        public static UInt64 GetLegacySerialNumberFromSerialNumber(string serialNumber)
        {
            UInt64 retVal = 0;

            Oca.Occ.DataTypes.OcaString tempStr = new Oca.Occ.DataTypes.OcaString(serialNumber);
            if (!String.IsNullOrEmpty(tempStr.Value))
            {
                int numOfChars = tempStr.Value.Length;
                int startIndex = 0;
                if (numOfChars > 16)
                {
                    startIndex = (tempStr.Value.Length - 16);
                    numOfChars = 16;
                }

                char[] serNumChars = tempStr.Value.ToUpperInvariant().ToCharArray(startIndex, numOfChars);
                // Now convert the hex chars to actual values
                foreach (char serStrChar in serNumChars)
                {
                    if (('0' <= serStrChar) && (serStrChar <= '9'))
                    {
                        retVal = (retVal << 4) | ((byte)(serStrChar - '0'));
                    }
                    else if (('A' <= serStrChar) && (serStrChar <= 'Z'))
                    {
                        // Letters past F still add 4 bits each, with values above 15; the OR then
                        // also sets bits in the previous digit.
                        retVal = (retVal << 4) | ((byte)((byte)(serStrChar - 'A') + 10));
                    }
                }
            }

            return retVal;
        }

        /// <summary>
        /// This method converts the MAC Address UInt64 value to a string value
        /// </summary>
        /// <param name="macAddress">The UInt64 value representing the MAC Address</param>
        /// <returns>The MAC address as a string</returns>
        public static string MACAddressUInt64ToString(UInt64 macAddress)
        {
            byte[] byteArray = new byte[6];

            // Get the separate bytes in the right order in the byte array
            for (int i = 0; i < byteArray.Length; i++)
            {
                // Byte i holds bits 8*i and up, so the array starts least significant first and
                // the top two bytes of the UInt64 are dropped.
                byteArray[i] = (byte)(macAddress >> (i * 8));
            }

            // After the reversal the most significant byte comes first, e.g. 0x001C44010203 gives
            // "00:1C:44:01:02:03".
            Array.Reverse(byteArray);

            string macAddressString = string.Join(":", byteArray.Select(b => b.ToString("X2", CultureInfo.InvariantCulture)));

            return macAddressString;
        }

        /// <summary>
        /// This method converts the MAC Address string value to a UInt64 value
        /// </summary>
        /// <param name="macAddressString">The string value representing the MAC Address</param>
        /// <returns>The MAC address as a UInt64 value</returns>
        public static UInt64 MACAddressStringToUInt64(string macAddressString)
        {
            UInt64 macAddress = 0;

            // Both dash and colon separators are removed, so "00-1C-44-01-02-03" and
            // "00:1C:44:01:02:03" give the same value.
            macAddressString = macAddressString.Replace("-", "");
            macAddressString = macAddressString.Replace(":", "");

            // Null comes back for an empty string or non-hex digits, and Array.Reverse then throws
            // on it.
            byte[] byteArray = UploadHelpers.StringToByteArray(macAddressString);

            // Reversing puts the least significant byte at index 0, to match the shift by i * 8
            // below.
            Array.Reverse(byteArray);

            for (int i = 0; i < byteArray.Length; i++)
            {
                macAddress += (((UInt64)byteArray[i]) << (i * 8));
            }

            return macAddress;
        }

        public static string GetDomainFromHostName(string host)
        {
            // "Dev-1.site.local" gives "site.local."; the result keeps a trailing dot, and empty
            // parts from doubled dots are dropped. A host with no dot gives an empty string.
            string[] parts = host.Split('.');
            string domain = "";

            // the device name is followed by the domain name separated by dots - format is: DeviceName.DomainName
            // so, the first part is the device name, and everything else is the domain name
            // we want to check for device names on the domain, so chop off the device name to get the domain name
            for (int index = 1; index < parts.Length; index++)
            {
                if (false == String.IsNullOrEmpty(parts[index]))
                {
                    domain += parts[index];
                    domain += '.';
                }
            }

            return domain;
        }

        /// <summary>
        /// Converts a hex string to a byte array.
        /// </summary>
        /// <param name="hexString">The hex sting that need to be converted.</param>
        /// <returns>Return the byte array from the hex string.</returns>
        public static byte[] HexStringToByteArray(string hexString)
        {
            byte[] byteArray = null;

            // The regex accepts only hex digits. An odd length gets a leading zero, since pairs
            // are taken at even indexes.
            if (OnlyHexInString(hexString))
            {
                if (false == UploadHelpers.IsEven(hexString.Length))
                {
                    hexString = "0" + hexString;
                }
                byteArray = Enumerable.Range(0, hexString.Length).
                                      Where(x => x % 2 == 0).
                                      Select(x => Convert.ToByte(hexString.Substring(x, 2), 16)).
                                      ToArray();
            }

            return byteArray;
        }
        /// <summary>
        /// This method extracts the device name from the full host name.
        /// This method first validates that the device name is extracted. If the host name has no device name, the
        /// method will fail gracefully and return an empty string.
        /// </summary>
        /// <param name="hostName">The host name of the device.</param>
        /// <returns>The device name.</returns>
        public static string GetDeviceNameFromHostName(string hostName)
        {
            // A null host name throws here; a name starting with a dot gives an empty device name.
            string deviceName = string.Empty;

            // the device name is followed by the domain name separated by dots - format is: DeviceName.DomainName
            if (hostName.Contains('.'))
            {
                // the first part is the device name, just split on dots
                deviceName = hostName.Split('.')[0];
            }
            else
            {
                deviceName = hostName;
            }

            return deviceName;
        }

        /// <summary>
        /// This method extracts the MAC address from the full host name. It assumes that the
        /// device name contains the last 6 hexadecimal digits of the device MAC address.
        /// </summary>
        /// <param name="hostName">The full host name which contains the MAC address. The host
        /// name may also contain a domain name.</param>
        /// <returns>String containing the MAC address. If the host name does not contain a valid
        /// Omneo device name, then the default MAC address is returned.</returns>
        public static string GetMACAddressStringFromHostName(string hostName)
        {
            string macAddressString = string.Empty;

            // This byte array is changed in place below, which is why it is built on each call
            // rather than shared.
            byte[] defaultMacAddress = { 0, 28, 68, 0, 0, 0 };
            string deviceNamePart = string.Empty;

            if (false == string.IsNullOrEmpty(hostName))
            {
                macAddressString = GetDeviceNameFromHostName(hostName);

                // The device names have the format: DeviceType-XXXXXX
                // where the X's are the 6 least significant digits in the device MAC address (hexadecimal).
                if ((false == string.IsNullOrEmpty(macAddressString)) && macAddressString.Contains('-'))
                {
                    // Names starting with CAP2 use a different fixed upper half of the address.
                    if (macAddressString.StartsWith("CAP2", StringComparison.OrdinalIgnoreCase))
                    {
                        byte[] cap2DefaultMacAddress = { 0, 29, 193, 0, 0, 0 };
                        defaultMacAddress = cap2DefaultMacAddress;
                    }

                    // now extract the 6 hexadecimal digits corresponding to 3 bytes after the dash character
                    // The bytes (XXXXXX) are the device MAC address.
                    deviceNamePart = macAddressString.Split('-')[1];

                    // The device name part must consist of 6 hexadecimal characters.
                    if (deviceNamePart.Length == 6)
                    {
                        // The 6-digit length check here makes the hex conversion always return 3
                        // bytes when it succeeds.
                        byte[] subnetMacAddress = HexStringToByteArray(deviceNamePart);

                        // dummy check - must return 3 bytes
                        if ((null != subnetMacAddress) && (subnetMacAddress.Length == 3))
                        {
                            // Replace the least significant 3 entries of the default sets of MAC address bytes
                            for (int index = 0; index < 3; index++)
                            {
                                defaultMacAddress[index + 3] = subnetMacAddress[index];
                            }
                        }
                    }
                }
            }

            // If the name has no valid 6-digit suffix, the fixed upper half comes back with
            // 00:00:00 as the lower half.
            return MACAddressUInt64ToString(MACAddressByteArrayToUInt64(defaultMacAddress));
        }

        private static bool OnlyHexInString(string hexString)
        {
            // \A and \Z anchor the whole string, so any non-hex character fails. A null string
            // makes Regex.IsMatch throw.
            return Regex.IsMatch(hexString, @"\A\b[0-9a-fA-F]+\b\Z");
        }
    }
}
