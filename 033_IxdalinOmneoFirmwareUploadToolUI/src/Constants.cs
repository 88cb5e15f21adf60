namespace Ixdalin.Omneo.FirmwareUploadTool.UI
{
    /// <summary>
    /// Column indexes must match the order in which the device list's columns are created; indexes
    /// 1 to 4 are not named here, so a shifted or inserted column silently misroutes row updates.
    /// </summary>
    public static class Constants
    {
        /*
         * Constants for indexes of subitems of ListView items
         * used when refreshing rows after device parameters read
         * OR programming events generated. 
         */

        // Column with D-Name (Product-ID) of the device
        public const int LVNameIndex = 0;
        // Column with the IP address of the device
        public const int LVIPAddressIndex = 5;
        // Column with the port of the device
        public const int LVPortIndex = 6;
        // Column with MAC address of the device
        public const int LVMACAddressIndex = 7;

        // Column with texts saying supported, limited etc.
        public const int LVComponentIndex = 8;
        // Column with the current version
        public const int LVVersionIndex = 9;
        // Column with programming status
        public const int LVStatusIndex = 10;
        // Column with programming progress in percent
        public const int LVProgressIndex = 11;

        /// <summary>
        /// Fore colours for a row depending on whether its component is supported; they are
        /// readonly fields, not consts, because Color is a struct.
        /// </summary>
        public static readonly System.Drawing.Color SupportedColor = System.Drawing.Color.Black;
        public static readonly System.Drawing.Color UnsupportedColor = System.Drawing.Color.Gray;
        /// <summary>
        /// Failed status uses white text on red.
        /// </summary>
        public static readonly System.Drawing.Color StatusFailedBackColor = System.Drawing.Color.Red;
        public static readonly System.Drawing.Color StatusFailedForeColor = System.Drawing.Color.White;
        public static readonly System.Drawing.Color StatusOKBackColor = System.Drawing.Color.White;
    }
}
