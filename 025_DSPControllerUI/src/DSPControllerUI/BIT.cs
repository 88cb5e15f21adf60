/*
 * Treats a byte[] as a bit array with bit 0 at the top bit of byte 0: idx >> 3 selects the byte
 * and bitmasktable[idx & 7] the bit. On top of this it finds the first set bit and formats set
 * bits as 1-based ranges.
 */
using System;
namespace DSPControllerUI
{
internal class BIT
    {
    static byte[] bitmasktable = {    0x80, 0x40, 0x20, 0x10, 0x08, 0x04, 0x02, 0x01 };


    public static bool getonebit(ref byte[] bf, int idx)
        {
        // A null array reads as all bits clear.
        if (bf == null) return (false);
        int i = (idx >> 3);


        return ((bf[i] & bitmasktable[idx & 0x07])==0 ? false : true);
        }

    public static void setonebit(ref byte[] bf, int idx, bool set)
        {
        int i = (idx >> 3);

        if (set) bf[i] |= bitmasktable[idx & 0x07];
        else     bf[i] &=(byte)(~(bitmasktable[idx & 0x07]));
        } 

    public static int findonebitset(ref byte[] bf, int len)
        {
        for (int i = 0; i < len; ++i)
            {
            if (getonebit(ref bf, i))
                return (i);
            }
        // −1 when none of the first len bits is set.
        return (-1);
        }

    /// <summary>
    /// E.g. len 6 with bits 0, 1, 2, 4 set gives "1-3,5"; no set bits gives "NONE" and all len set
    /// gives "ALL". A run ending at clear bit i is closed with i, the 1-based number of its last
    /// set bit.
    /// </summary>
    public static String ToString(ref byte[] bf, int len)
        {
        String s = "";
        int j = -1, k = -1, l=0, cnt=0;

        for (int i = 0; i < len; ++i)
            {
            if (getonebit(ref bf, i))
                {
                if (k < 0)
                    {
                    k = j = i;
                    if (s.Length > 0) s += ",";
                    s += (i + 1).ToString();
                    }
                else
                    {
                    ++j;
                    }
                cnt++;
                }
            else if (k>-1)
                {
                if (j > k)
                    {
                    s += "-" + i.ToString();
                    }
                k = j = -1;
                }
            }

        // A run still open at the end closes with len, the 1-based number of the last bit.
        if (k > -1 && j > k) s += "-" + len.ToString();

        if (cnt == 0) s = "NONE";
        else if (cnt == len) s = "ALL";
        return (s);
        }
    }
}
