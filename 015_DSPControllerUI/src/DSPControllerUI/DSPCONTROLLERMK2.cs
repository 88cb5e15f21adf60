/*
 * Declares flag enums and fixed-layout structs for exchanging data with native code, where the
 * sequential structs keep their declared field order with 4-byte packing.
 */
using System;
using System.Windows.Controls;
using System.Windows.Threading;
using System.Windows.Interop;
using System.Runtime.InteropServices;

using RCM28DSPUINET;

namespace DSPControllerUI
{
    [Flags]
    public enum dcms_mode
    {
        off = 0x0,
        slave = 0x20,
        master = 0x40
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct THRM_HR_TRS
    {
        public float min;
        public float max;
    };

    [Flags]
    public enum testgen
    {
        sine = 0x0,
        white = 0x1,
        pink = 0x2
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct TXJOB
    {
        public int id;
        public int time10_fcnt6_inv;
         /// <summary>
         /// Marshalled inline as exactly 64 bytes rather than as a pointer.
         /// </summary>
         [MarshalAs(UnmanagedType.ByValArray, SizeConst = 64)]
         public byte[] prm;
    }

    [StructLayout(LayoutKind.Explicit)]
    internal struct SingleInt32Union
    {
        /// <summary>
        /// Both fields share offset 0, so setting fval and reading ival yields the float's IEEE 754
        /// bit pattern.
        /// </summary>
        [FieldOffset(0)] public float fval;
        [FieldOffset(0)] public int ival;
    }
}
