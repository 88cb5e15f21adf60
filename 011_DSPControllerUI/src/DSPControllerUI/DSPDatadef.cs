using System;
using System.Runtime.InteropServices;
using System.Windows;

namespace DSPControllerUI
{
#if !SOLRENOR
// Supervision
    [Flags] public enum dcms_mode
    {
        /// <summary>
        /// off is 0, so a HasFlag test for it is always true. Compare for equality instead.
        /// </summary>
        off         = (0x00)
        ,
        slave       = (0x20)
        ,
        master      = (0x40)
    };

    /// <summary>
    /// Pack=1 leaves no padding, so the struct is exactly 28 bytes: five floats, an int, a short
    /// and two bytes.
    /// </summary>
    [ComVisible(true)]
    [StructLayout(LayoutKind.Sequential,Pack=1)]
    public struct MSWEEPMEASUREREQUEST // Sent to all Audioslave Devices 
    {
        public float level;
        public float sweepstart;
        public float sweepstop;
        public float q;
        public float settletime;
        public int iristimestamp;
        public short id_bits;
        public byte steps;
        public byte linear_bits;
    };

    [ComVisible(true)]
    [StructLayout(LayoutKind.Sequential,Pack=4)]
    public struct MSWEEPMEASURERESULT
    {
        public MSWEEPMEASUREREQUEST sweepreq;
        public int nrofvalues_active_bits;
        /// <summary>
        /// ByValArray with SizeConst=256 means measpts must hold 256 entries when marshaled. At 8
        /// bytes per MUI that is 2048 bytes.
        /// </summary>
        [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst=256)]
        public MUI[] measpts;
    };
#endif

    [ComVisible(true)]
    [StructLayout(LayoutKind.Sequential,Pack=4)]
    public struct MSWEEPCHANNELRESULT
    {
        public int result;
        /// <summary>
        /// smr and refsmr each carry the whole 256-entry point array, so every channel result holds
        /// two of them.
        /// </summary>
        public MSWEEPMEASURERESULT smr;
        public MSWEEPMEASURERESULT refsmr;
    };

    [ComVisible(true)]
    [StructLayout(LayoutKind.Sequential,Pack=4)]
    public struct MSWEEPRESULT
    {
        public int tol;
        public float fex;
        /// <summary>
        /// scr must hold 8 entries, one per channel, when marshaled.
        /// </summary>
        [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst=8)]
        public MSWEEPCHANNELRESULT[] scr;
    };

#if !SOLRENOR
    [ComVisible(true)]
    [StructLayout(LayoutKind.Sequential,Pack=4)]
    public struct MTESTGENDLGDATA
    {
        /// <summary>
        /// Without MarshalAs, each bool here marshals as a 4-byte Win32 BOOL, not a single byte.
        /// </summary>
        public bool enable;
        public bool mix;        // select built-in mixer or post-mixer
        public bool post;       // pre/post initial dsp
        public float freq;      // test signal freuency
        public float gain;      // test signal gain, dBFS
        public uint type;       // off, pink, white, tone
    };

    [ComVisible(true)]
    [StructLayout(LayoutKind.Sequential,Pack=4)]
    public struct MUI
    {
        public Single u;
        public Single i;
    };

    public enum REQUESTTYPE
    {
        DONE,           // This request is complete
        READ,           // Read data or dialog, depending on response needed
        WRITE,          // Write data or dialog, depending on response needed
        UNKNOWN,        // Unknown request type - ignore
        FUNCTION        // Requests to run functions in either device
    };

    [Flags] public enum testgen
    {
        /// <summary>
        /// sine is 0, so it can't be tested as a flag. Check type equality instead.
        /// </summary>
        sine            = (0x00<<0)
        ,
        white           = (0x01<<0)
        ,
        pink            = (0x02<<0)
    };

    /// <summary>
    /// The values are implicit and in declaration order, so REVISION is 0 and DEVICEBITS is 18.
    /// Inserting or reordering members shifts every value after it.
    /// </summary>
    public enum PARAMETER
    {
        REVISION = 0,
        LEVEL,
        UPTIME,
        MUTE,
        DEVICEMODEL,
        FIRBYPASS,
        SPEAKER,
        DEVICESETTING,
        INPUTCHANSETTING,
        OUTPUTCHANSETTING,
        IPADDRESS,
        SMPRATE,
        PRESETTITLE,
        TRIM,
        MCONFIGURATION,
        MSUPERVISION,
        MFINGERPRINT,
        TEST,
        // next overload global members
        DEVICEBITS,
        INPUTBITS,
        OUTPUTBITS,
        CONFIGLEDS,
        TEMPLIMITERBYPASS,
        CONFIGURATION,
        DESCRIPTION,
    };

    [StructLayout(LayoutKind.Sequential,Pack=2)]
    public struct PRESETTITLE
    {
        /// <summary>
        /// ByValTStr reserves 30 characters including the terminator, so at most 29 are kept.
        /// Longer titles are truncated.
        /// </summary>
        [MarshalAsAttribute(UnmanagedType.ByValTStr, SizeConst=30)]
        public string s;
    };
#endif

    [ComVisible(true)]
    [StructLayout(LayoutKind.Sequential,Pack=4)]
    public struct MTHRM_HR_TRS
    {
        public float lo;
        public float hys;
    };

#if !SOLRENOR
    [ComVisible(true)]
    [StructLayout(LayoutKind.Sequential,Pack=4)]
    public struct MSUPERVISIONDLGDATA
    {
        /// <summary>
        /// With Pack=4, online starts at offset 8: gposwtch takes 0-3, the three state bytes take
        /// 4-6, then one byte of padding.
        /// </summary>
        public int gposwtch;
        public byte amplifierstate;
        public byte amplifierstatedetect;
        public byte amplifierstatelogging;
        public int online;
        [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst=3)]
        public byte[] logging;
        [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst=3)]
        public byte[] devicedetect;
        [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst=2)]
        public INPUTSTATEFLAGS[] inputdetect;
        [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst=2)]
        public OUTPUTSTATEFLAGS[] outputdetect;
    };
#endif

    [StructLayout(LayoutKind.Sequential,Pack=4)]
    public struct SWEEPMEASUREREQUEST
    {
        public Single level;
        public Single f_start;
        public Single f_stop;
        public Single q;
        public Single settletime;
        /// <summary>
        /// Unlike iristimestamp in MSWEEPMEASUREREQUEST, this timestamp is a Single.
        /// </summary>
        public Single iris_timestamp;
        public Int32 id16_steps8_linear_solo_pre;
    };

    [StructLayout(LayoutKind.Sequential,Pack=4)]
    public struct TXJOB
    {
        public Int32 id;
        public Int32 time10_fcnt6_inv;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=64)] public Byte[] prm;
    };

    [StructLayout(LayoutKind.Sequential,Pack=4)]
    public struct RXJOB
    {
        public Int32 id;
        public Int32 time10_fcnt6;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=64)] public Byte[] prm;
    };

#if !SOLRENOR
    /// <summary>
    /// Both fields share offset 0, so the float bits can be read as an int without conversion. For
    /// example, 1.0f reads as 0x3F800000.
    /// </summary>
    [StructLayout(LayoutKind.Explicit)]
    internal struct SingleInt32Union {
        [FieldOffset(0)] public Single fval;
        [FieldOffset(0)] public Int32  ival;
    };

    [ComVisible(true)]
    [StructLayout(LayoutKind.Sequential,Pack=4)]
    public struct OUTPUTSTATEFLAGS
    {
        /// <summary>
        /// flags must hold exactly 3 bytes when marshaled.
        /// </summary>
        [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst=3)] 
        public byte[] flags;
    };
#endif
}
