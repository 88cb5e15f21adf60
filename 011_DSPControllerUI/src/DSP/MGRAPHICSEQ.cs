/*
 * Fixed-layout, 1-byte-packed struct for marshalling: 31 floats, a quality float, 4 bypass bytes,
 * a filter byte and 3 filler bytes, 136 bytes in all.
 */
using System.Runtime.InteropServices;

namespace DSP
{
    [StructLayout(LayoutKind.Sequential, Pack = 0x01, CharSet = CharSet.Ansi)]
    public struct MGRAPHICSEQ
    {
        [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = 31, ArraySubType = UnmanagedType.R4)] public float[] v;
        public float quality;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)] public byte[] bypass;
        public byte filter;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)] public byte[] dummy;



        public MGRAPHICSEQ(int a)
        {
            // Must hold exactly 31 entries (DEVICE.NROFGRAPHICSEQ) to match SizeConst of the fixed
            // field.
            v = new float[DSPControllerUI.DEVICE.NROFGRAPHICSEQ];
            filter = 0;
            bypass = new byte[4];
            quality = 0.0f;
            dummy = new byte[3];
        }


    };
};
