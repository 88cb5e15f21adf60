/*
 * Helpers that treat a byte array as a bit field, with bit 0 as the most significant bit of byte
 * 0. They read, set, clear and search single bits, and format the set bits as 1-based ranges.
 * Search and formatting are built on getonebit, so both give the same index-to-bit mapping.
 */
namespace DSPControllerUI
{
    class BIT
    {
        /// <summary>
        /// Index 0 maps to the most significant bit, so bit 10 is byte 1, mask 0x20.
        /// </summary>
        static byte[] bitmasktable = { 0x80, 0x40, 0x20, 0x10, 0x8, 0x4, 0x2, 0x1 };
        public static bool getonebit(ref byte[] bf, int idx)
        {
            if (bf == null)
                return false;
            // idx >> 3 selects the byte and idx & 7 the bit within it; an idx past the array end
            // throws IndexOutOfRangeException.
            int byteidx = idx >> 3;
            return ((bf[byteidx] & bitmasktable[idx & 7]) != 0);
        }
        /// <summary>
        /// Unlike getonebit there is no null guard, so bf must be non-null and long enough for idx.
        /// </summary>
        public static void setonebit(ref byte[] bf, int idx, bool set)
        {
            int byteidx = idx >> 3;
            if (set == true)
                bf[byteidx] |= bitmasktable[idx & 7];
            else
                bf[byteidx] &= (byte)(~bitmasktable[idx & 7]);
        }
        /// <summary>
        /// Scans bits from start up to but not including len, returning the first set index or -1
        /// when none is set.
        /// </summary>
        public static int findonebitset(ref byte[] bf, int start, int len)
        {
            int i;
            for (i = start; i < len; i++)
            {
                if (getonebit(ref bf, i) == true)
                    return i;
            }
            return -1;
        }
        /// <summary>
        /// With bits 0,1,2 and 4 set and len 6 this yields "1-3,5"; a null array reads as all clear
        /// and gives "NONE".
        /// </summary>
        public static string ToString(ref byte[] bf,int len)
        {
            string s = "";
            int startrange = -1;
            int nroflinksonrange = 0;
            int nrofonebits = 0;
            for (int i = 0; i < len; i++)
            {
                if (getonebit(ref bf, i) == true)
                {
                    if (startrange < 0)
                    {
                        startrange = i;
                        if (s.Length > 0) s += ",";
                        s += (i + 1).ToString();
                    }
                    else
                    {
                        nroflinksonrange++;
                    }
                    nrofonebits++;
                }
                else if (startrange > -1)
                {
                    if (nroflinksonrange > 0)
                    {
                        // i is the first clear bit, which as a 1-based number is the last set bit
                        // of the range.
                        s += "-" + (i).ToString();
                    }
                    nroflinksonrange = 0;
                    startrange = -1;
                }
            }
            // A range still open at the end runs up to bit len, written 1-based as len.
            if (startrange > -1 && nroflinksonrange > 0)
            {
                s += "-" + len.ToString();
            }
            // These replace the built string, so a fully set or fully clear field never shows as a
            // range.
            if (nrofonebits == 0) s = "NONE";
            else if (nrofonebits == len) s = "ALL";
            return s;

        }
    };
}
