using System;
using System.Runtime.InteropServices;
using DSPControllerUI;

namespace DSPControllerUI
{
    #region Native Dante Administration STRUCT
    /// <summary>
    /// Fields are laid out in declaration order, so the embedded AMP_ structs and the two 30-byte
    /// LCDLINE entries determine the offsets of everything after them.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible (true)]
    public struct DEV
    {
        // IN
        public System.UInt32    audible_fingerprint;

        // OUT
        public float            mains_u;
        public float            main_i;
        public AMP_STATECOUNTS  amp_statecounts;
        public float            aes_samplerate;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public byte[]           stateflag;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[]           gpi;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[]           gpo;
        public AMP_DEVLED       amp_led;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public DSPControllerUI.LCDLINE[] amp_lcd;
    }

#if !SOLRENOR
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible (true)]
    public struct MSUPERMETER_READING
    {
        // IN
        public DEV device;
        // OUT
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[] failover;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public MOUTPUT[] output;
    }
#endif
    #endregion
}
