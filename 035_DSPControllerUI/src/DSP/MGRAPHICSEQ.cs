/*
 * Packed sequential layout for native calls: 31 floats in v, a quality float, 4 bypass bytes, a
 * filter byte and 3 dummy bytes, 136 bytes in all.
 */
using System.Runtime.InteropServices;
using QuasaRel;

namespace DSP
{
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct MGRAPHICSEQ
    {
        [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = 31, ArraySubType = UnmanagedType.R4)]
        public float[] v;
        public float quality;
        [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = 4)]
        public byte[] bypass;
        public byte filter;
        [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = 3)]
        public byte[] dummy;

        /// <summary>
        /// The argument is not read; the constructor gives each array its SizeConst length so
        /// by-value marshalling finds arrays of the declared sizes.
        /// </summary>
        public MGRAPHICSEQ(int a)
        {
            v = new float[31];
            filter = 0;
            bypass = new byte[4];
            quality = 0;
            dummy = new byte[3];
        }
    }
}
