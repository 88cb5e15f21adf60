/*
 * Mirrors a packed native layout: 31 float values, a quality float, 4 bypass bytes, a filter byte
 * and 3 trailing bytes, with fixed-size arrays so the marshaled size stays constant.
 */
using System.Runtime.InteropServices;
using System.Windows.Controls;

namespace DSP
{
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct MGRAPHICSEQ
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 31, ArraySubType = UnmanagedType.R4)]
        public float[] v;

        public float quality;

        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
        public byte[] bypass;

        public byte filter;

        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public byte[] dummy;

        /// <summary>
        /// Allocates each array at its SizeConst length, since a default struct leaves them null.
        /// </summary>
        public MGRAPHICSEQ(int a)
        {
            v = new float[31];
            filter = 0;
            bypass = new byte[4];
            quality = 0f;
            dummy = new byte[3];
        }
    }
}
