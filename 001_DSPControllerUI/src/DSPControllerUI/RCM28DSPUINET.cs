/*
 * Declares fixed-layout structs and numbered enums for data blocks that the interop marshaler
 * copies between unmanaged memory and managed code. Field order, Pack and every SizeConst together
 * fix the byte offsets, so reordering, retyping or resizing one field moves every field after it.
 * Larger blocks nest smaller ones: MSUPERMETER_READING holds a DEV plus MINPUT and MOUTPUT pairs,
 * and DEVICESETTING holds per-channel setting records. The GPICFG, GPOCFG and RXJOB structs carry
 * a raw 64-byte prm buffer, and each GPIPRM_ and GPOPRM_ struct fits within 64 bytes. CMD,
 * DATATYPE and PARAMETER are separate numberings, so one name can carry different values, such as
 * CHANNELEQ being 2 in CMD and 1 in DATATYPE.
 */
namespace DSPControllerUI
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Holds only bytes, so its alignment is 1 despite Pack=4 and it takes exactly 2 bytes inside
    /// DEV, with no padding.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4), ComVisible(true)]
    public struct AMP_DEVLED
    {
        /// <summary>
        /// Marshal.StructureToPtr throws ArgumentException when an inline array is shorter than its
        /// SizeConst, and a default-constructed struct leaves the array null, so allocate it with
        /// exactly SizeConst elements before writing the struct out.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public byte[] brdgd_mono_0dB_35db_32db_stdby_power_irisnet_log;
    }

    [StructLayout(LayoutKind.Sequential, Pack=4), ComVisible(true)]
    public struct AMP_OUTLED
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=1)]
        public byte[] _0dB_10db_20db_30db_protect_mute;
    }

    /// <summary>
    /// Three uints (12 bytes) and three ushorts (6 bytes) make 18 bytes, which the 4-byte alignment
    /// pads to 20, so Marshal.SizeOf reports 20.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4), ComVisible(true)]
    public struct AMP_STATECOUNTS
    {
        public uint time;
        public uint power_on;
        public uint amp_on;
        public ushort protect;
        public ushort ampfail;
        public ushort mainsfail;
    }

    /// <summary>
    /// Two floats and a short make 10 bytes, padded to 12; unlike its neighbours it is not exposed
    /// to COM.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct AUDIO_AES
    {
        public float time_d2a;
        public float time_a2d;
        public short audioaesbits;
    }

    /// <summary>
    /// Two 8-byte arrays give 16 bytes; GPOPRM_STATEFLAGS embeds three of these inline.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct CHANNELFLAGS
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=8)]
        public byte[] oc;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=8)]
        public byte[] ic;
    }

    /// <summary>
    /// Each value from 0 to 0x48 appears exactly once across the 73 members, but they are listed
    /// out of numeric order. C# accepts duplicate enum values silently, so check the whole list
    /// before adding one; the next unused value is 0x49.
    /// </summary>
    [ComVisible(true)]
    public enum CMD
    {
        AUDIOINPUT = 0x3e,
        CHANNELDELAY = 5,
        CHANNELEQ = 2,
        CLEAR = 0x31,
        CLEARREF = 0x2d,
        CLOCKSTATUS = 0x39,
        CLOSE = 0x3d,
        CLRSTATEFLAGS = 60,
        CONFIGLEDS = 13,
        CONFIGURATION = 0,
        DANTE_SUBSCRIPTION = 0x3b,
        DELAYTEMP = 0x15,
        DESCRIPTION = 14,
        DEVICESETTING = 0x1c,
        DEVICESTATUS = 0x3a,
        DIRTYFLAG = 0x18,
        EXPORTPRESET = 0x2c,
        EXPORTSPEAKERSETTING = 0x37,
        EXPREF = 0x30,
        FIR = 0x1b,
        FIRBYPASS = 10,
        FIRHEADER = 9,
        GPICFG = 0x22,
        GPO = 0x21,
        GPOCFG = 0x24,
        HEADROOM = 0x26,
        IMPORTPRESET = 0x2b,
        IMPORTSPEAKERSETTING = 0x36,
        IMPREF = 0x2f,
        INITIALPRESET = 0x2a,
        LEVEL = 12,
        LIMITER = 0x11,
        LINEARRAYDELAY = 6,
        LINEARRAYEQ = 3,
        LOAD = 0x12,
        LOADPRESET = 0x19,
        LOADRANGE = 0x33,
        MASTERDELAY = 4,
        MASTEREQ = 1,
        MUTE = 11,
        OUTPUTDELAY = 7,
        PILOTDETECT_NOTCH = 0x1f,
        PILOTDETECT_THRESHOLD = 0x20,
        PILOTTONE_ENABLE = 0x1d,
        PILOTTONE_LEVEL = 30,
        POWERDELAY = 0x38,
        PRESETTITLE = 0x16,
        PRESETTITLES = 40,
        RESETLOADMEAS = 0x34,
        ROUTING = 0x17,
        RXJOBCFG = 0x23,
        SAVEPRESET = 0x29,
        SETREF = 0x2e,
        SIDECHAIN_LIMITER = 0x40,
        // Sent by the asymmetric EQ views borrowed from 011; no copy gives its code, so it takes the next free one (value unknown).
        ASYMMETRICEQ = 0x41,
        // Sent by the RCM28RemoteAmpsUINET (025) views; no copy gives their codes, so they take the next free ones (values unknown).
        XOVERLINKAB = 0x42,
        BREAKIN = 0x43,
        LOCK = 0x44,
        UNLOCK = 0x45,
        OWNERPASSWORD = 0x46,
        INPUTNAME = 0x47,
        OUTPUTNAME = 0x48,
        /// <summary>
        /// Its value fills the gap between 0x3e and 0x40, even though it is listed after the higher
        /// codes.
        /// </summary>
        SIDECHAIN_LIMITER_ACTIVE = 0x3f,
        SPEAKER = 15,
        SPEAKERPROTECTION = 0x10,
        SUPERMETER_READING = 0x35,
        SUPERVISION = 0x27,
        SWEEPRESULT = 20,
        TESTGEN = 0x13,
        TOLERANCE = 50,
        TRIM = 0x1a,
        TXJOBCFG = 0x25,
        XOVEREX = 8
    }

    /// <summary>
    /// Internal, so it is visible only inside this assembly; its values are plain numbers, not
    /// masks.
    /// </summary>
    internal enum CONFIGURATION_BIT
    {
        ADCLIP = 7,
        AESERROR = 6,
        AESLOCK = 5
    }

    /// <summary>
    /// Has no StructLayout attribute, but C# structs default to sequential layout with ANSI
    /// strings, so s occupies 0x100 inline bytes.
    /// </summary>
    public struct CharBuffer
    {
        /// <summary>
        /// ByValTStr keeps room for the terminating null, so at most 255 characters survive
        /// marshaling and longer strings are cut off.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst=0x100)]
        public string s;
    }

    /// <summary>
    /// Pack=2 makes no difference for a lone inline string; the label keeps at most 63 characters
    /// plus the terminator.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=2)]
    public struct DANTESUBSCRIPTION
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst=0x40)]
        public string label;
    }

    /// <summary>
    /// Each value from 0 to 18 appears exactly once, so the next unused value is 19; FIRHEADER
    /// shares its value 9 with CMD.FIRHEADER.
    /// </summary>
    public enum DATATYPE
    {
        FIRDATA = 10,
        FIRHEADER = 9,
        GRAPHICEQ = 4,
        GRAPHICEQ_BYPASS = 15,
        GRAPHICEQ_GAIN = 0x10,
        GRAPHICEQ_QUAL = 13,
        GRAPHICEQ_TYPE = 14,
        LINEARRAYDELAY = 3,
        LINEARRAYEQ = 2,
        MASTERDELAY = 5,
        MASTEREQ = 0,
        MDYNAMICS = 8,
        MREQUEST = 11,
        MROUTING = 12,
        MXOVER = 7,
        OUTPUTDELAY = 6,
        SPEAKER = 0x11,
        CHANNELEQ = 1,
        // The borrowed 011 plot's asymmetric EQ curves; the next free value.
        ASYMMETRICEQ = 18
    }

    /// <summary>
    /// Offsets: amp_statecounts at 12, aes_samplerate at 32, stateflag at 36, gpi at 39, gpo at 40,
    /// amp_led at 41 and amp_lcd at 43. The two 30-byte LCDLINEs end at 103, padded to 104.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4), ComVisible(true)]
    public struct DEV
    {
        public uint audible_fingerprint;
        public float mains_u;
        public float main_i;
        public AMP_STATECOUNTS amp_statecounts;
        public float aes_samplerate;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=3)]
        public byte[] stateflag;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=1)]
        public byte[] gpi;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=1)]
        public byte[] gpo;
        /// <summary>
        /// Lands on an odd offset, which is allowed because the struct contains only bytes.
        /// </summary>
        public AMP_DEVLED amp_led;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public DSPControllerUI.LCDLINE[] amp_lcd;
    }

    /// <summary>
    /// With ANSI marshaling, name spans 4..33, the two shorts sit at 34 and 36, and two padding
    /// bytes push airtemperature to 40; ic starts at 52.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct DEVICESETTING
    {
        public uint version;
        /// <summary>
        /// At most 29 characters plus the terminator fit here; the marshaler truncates longer
        /// names.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst=30)]
        public string name;
        public short initialpreset;
        public short loadedpreset;
        public float airtemperature;
        public float testgen_frequ;
        public uint devicebits;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public DSPControllerUI.INPUTCHANSETTING[] ic;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public DSPControllerUI.OUTPUTCHANSETTING[] oc;
        public DSPControllerUI.AUDIO_AES audio_aes;

        // Written only by the borrowed 011 mini dynamics view (SetAmpGain, which nothing in this plug-in
        // calls). The host's block has no such field, so it is a property over a static, which
        // PtrToStructure leaves out.
        static float[] ampgain = new float[1];
        /// <summary>
        /// Every DEVICESETTING value shares one static array, so a write through amp_gain[0] on any
        /// copy shows up in all of them. Its length of 1 allows index 0 only.
        /// </summary>
        public float[] amp_gain { get { return ampgain; } }
    }

    internal enum DEVICESETTING_BIT
    {
        AES = 5,
        PAD = 4
    }

    /// <summary>
    /// The masks do not overlap and together cover all 16 bits, so a value splits cleanly into
    /// fields with bitwise AND. For example, 0x2A91 gives dcms_id 0x2A00, dcms_rx_mask 0x80,
    /// dcms_mode 0, editmode 0x10 and testgenmode 1.
    /// </summary>
    [Flags]
    public enum DSB : ushort
    {
        analog_damp = 8,
        audio_input = 4,
        /// <summary>
        /// Shift the masked value right by 8 to get the id as a number from 0 to 255; 0x2A00
        /// becomes 0x2A.
        /// </summary>
        dcms_id = 0xff00,
        dcms_mode = 0x60,
        dcms_rx_mask = 0x80,
        editmode = 0x10,
        /// <summary>
        /// A two-bit field rather than a single flag, so (bits &amp; testgenmode) yields 0 to 3 and
        /// must be compared as a number.
        /// </summary>
        testgenmode = 3
    }

    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct GPICFG
    {
        public int time10_fcnt6;
        /// <summary>
        /// A 64-byte raw buffer; the code gives no typed view of it.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=0x40)]
        public byte[] prm;
    }

    /// <summary>
    /// Its 2 + 1 + 1 + 60 bytes total exactly 64, the length of the prm buffers.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct GPIOPRM_PRM
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public byte[] channelmask;
        public byte type;
        public byte idx;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=60)]
        public byte[] value;
    }

    /// <summary>
    /// channelmask takes bytes 0..1, two padding bytes follow, and the 28-byte meas starts at 4,
    /// for 32 bytes in all.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct GPIPRM_MEAS
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public byte[] channelmask;
        public DSPControllerUI.SWEEPMEASUREREQUEST meas;
    }

    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct GPIPRM_MEMO
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public byte[] clear;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public byte[] toggle;
    }

    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct GPIPRM_POWER
    {
        public byte swtch;
    }

    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct GPIPRM_PRESET
    {
        public short index;
    }

    /// <summary>
    /// The four bytes after channelmask end at offset 6, padding moves frequency to 8, and level
    /// ends at 16.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct GPIPRM_TESTGEN
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public byte[] channelmask;
        public byte on;
        public byte mode;
        public byte solo;
        public byte pre;
        public float frequency;
        public float level;
    }

    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct GPOCFG
    {
        public int time10_fcnt6_inv_sync;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=0x40)]
        public byte[] prm;
    }

    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct GPOPRM_GPI
    {
        public byte index;
    }

    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct GPOPRM_MEMO
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public byte[] mask;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public byte[] value;
    }

    /// <summary>
    /// Bytes only, so alignment is 1 and the size is exactly 25 with no tail padding.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct GPOPRM_PRESET
    {
        public byte dirty;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=8)]
        public byte[] user;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=8)]
        public byte[] owner;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=8)]
        public byte[] factory;
    }

    /// <summary>
    /// 8 bytes for device plus three 16-byte CHANNELFLAGS give 56 bytes; the nested enums are
    /// types, not fields, so they add nothing to the layout.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct GPOPRM_STATEFLAGS
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=8)]
        public byte[] device;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=3)]
        public DSPControllerUI.CHANNELFLAGS[] channel;

        // Bit numbers in device, channel[].ic and channel[].oc, as the 025 state flag dialog
        // indexes its check boxes by them. No copy gives their values: numbered in the order the
        // dialog lists them.
        public enum device_bit { PUSH_TO_MAIC, PUSH_TO_PRE, CUE_MASTER_DIN, CUE_MASTER_A, CUE_MASTER_B, CUE_MASTER_A_DBU, CUE_MASTER_B_DBU, LIMITTER_LINK, ALL_OUTPUT_SENDPEAK, ALL_INPUT_SENDPEAK, PREFADER_SENDPEAK, SURROUND_DECODER, PHANTOM_A }
        /// <summary>
        /// Has a single member, so PHASE_REVERSE is 0.
        /// </summary>
        public enum input_bit { PHASE_REVERSE }
        /// <summary>
        /// Implicit numbering runs 0..9, ending at CUEMIX_2TR; device_bit likewise runs 0..12,
        /// ending at PHANTOM_A, both well within the 64 bits of an 8-byte array.
        /// </summary>
        public enum output_bit { MUTE, CUEMIX, CUEMIX_AREA_A_M, CUEMIX_AREA_A_S, CUEMIX_AREA_B_M, CUEMIX_AREA_B_S, CUEMIX_MASTER_A, CUEMIX_MASTER_B, CUEMIX_PRE, CUEMIX_2TR }
    }

    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct GPOPRM_TEMP
    {
        public float celsius;
    }

    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct GPOPRM_VU
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public byte[] channelmask;
        public byte selection;
        /// <summary>
        /// Signed, so it holds -128..127, unlike the unsigned selection byte before it.
        /// </summary>
        public sbyte db;
    }

    /// <summary>
    /// A 30-byte name, a short at 30, and floats at 32 and 36 make 40 bytes, so DEVICESETTING.ic
    /// spans 80 bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct INPUTCHANSETTING
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst=30)]
        public string name;
        public short inputchanbits;
        public float pilot_threshold;
        public float audio_gain;
    }

    [StructLayout(LayoutKind.Sequential, Pack=4), ComVisible(true)]
    public struct INPUTSTATEFLAGS
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=1)]
        public byte[] flags;
    }

    /// <summary>
    /// A one-method contract; nothing in this file implements it.
    /// </summary>
    public interface ITierInfo
    {
        int Value();
    }

    /// <summary>
    /// Raw bytes rather than a string, so no terminator is added or stripped and the 30 bytes pass
    /// through unchanged.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4), ComVisible(true)]
    public struct LCDLINE
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=30)]
        public byte[] b;
    }

    /// <summary>
    /// Takes default sequential layout with no explicit Pack, and eqs must hold 10 elements before
    /// being marshaled out.
    /// </summary>
    internal struct LINEARRAYEQBANK
    {
        public int nrofeq;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=10)]
        public DSP.EQPARAMETER[] eqs;
    }

    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct LOADRANGE
    {
        public float min;
        public float max;
    }

    /// <summary>
    /// Channel B codes equal the channel A code plus 7 (3→10 through 9→16). E_MAXLOG is 18, one
    /// past the highest other value of 17, so it counts the 18 codes 0..17.
    /// </summary>
    public enum LOG
    {
        AMPLIFIER_STATE = 0x11,
        CHA_INPUT_PILOT_DETECTION = 7,
        CHA_OPEN_LOAD_HI = 6,
        CHA_OUTPUT_PILOT_DETECTION = 8,
        CHA_PROTECT_REDUCTION = 3,
        CHA_PROTECTION_MUTE = 4,
        CHA_SHORTED_LOAD_LO = 5,
        CHA_THERMALHEADROOM = 9,
        CHB_INPUT_PILOT_DETECTION = 14,
        CHB_OPEN_LOAD_HI = 13,
        CHB_OUTPUT_PILOT_DETECTION = 15,
        CHB_PROTECT_REDUCTION = 10,
        CHB_PROTECTION_MUTE = 11,
        CHB_SHORTED_LOAD_LO = 12,
        CHB_THERMALHEADROOM = 0x10,
        E_MAXLOG = 0x12,
        FAULT_DISPLAY = 0,
        NETWORK = 2,
        THERMAL_WARNING = 1
    }

    /// <summary>
    /// Offsets: uptime at 160, mac 164..169, ip 170..173, gpi 174, one padding byte, aessamplerate
    /// at 176, six flag bytes 180..185, two padding bytes, powerdelay at 188 and atmel at 196, for
    /// 388 bytes in total.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4), ComVisible(true)]
    public struct MCONFIGURATIONDLGDATA
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst=0x20)]
        public string devicetype;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst=0x80)]
        public string revision;
        public int uptime;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=6)]
        public byte[] mac;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=4)]
        public byte[] ip;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=1)]
        public byte[] gpi;
        public float aessamplerate;
        public byte aeslocked;
        public byte aeserror;
        public byte aesok;
        public byte aesinput;
        public byte cbpconfig;
        public byte cbpsetting;
        public float powerdelay;
        public int autoswitching;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst=0x40)]
        public string atmel;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst=0x40)]
        public string sensitivity;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst=0x40)]
        public string breaker;
    }

    [StructLayout(LayoutKind.Sequential, Pack=4), ComVisible(true)]
    public struct MDANTE_DEVICE_CLOCK_STATUS
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst=0x100)]
        public string device;
        public ushort prefmaster;
        public ushort ispreferredmaster;
    }

    /// <summary>
    /// active sits at offset 256 and is followed by three padding bytes, so latency starts at 260.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4), ComVisible(true)]
    public struct MDANTE_DEVICE_STATUS
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst=0x100)]
        public string device;
        public byte active;
        public uint latency;
        public uint latency_max;
        public ushort fpp;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public DSPControllerUI.MDANTE_INTERFACE_STATUS[] interfacedata;
    }

    /// <summary>
    /// Three uints, 4 bytes and 6 bytes make 22 bytes, padded to 24.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4), ComVisible(true)]
    public struct MDANTE_INTERFACE_STATUS
    {
        public uint linkspeed;
        public uint txutil;
        public uint rxutil;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=4)]
        public byte[] ip;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=6)]
        public byte[] mac;
    }

    /// <summary>
    /// The values are sparse and must match the other side's codes exactly; they cannot be
    /// renumbered.
    /// </summary>
    public enum MDATATYPE
    {
        TYPE_FIR = 0x2a,
        TYPE_FLOAT = 9,
        TYPE_INT = 5,
        TYPE_MEMORY = 0x2b,
        TYPE_STRING = 11
    }

    /// <summary>
    /// The f-prefixed arrays and the ftitle array all hold 60 entries, while the u-prefixed arrays
    /// and utitle hold 30.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct MFINGERPRINT
    {
        public int requestfp;
        public int readfp;
        public int localfp;
        public int audible;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=60)]
        public int[] f;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=30)]
        public int[] u;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=60)]
        public byte[] fcfg;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=30)]
        public byte[] ucfg;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=60)]
        public DSPControllerUI.PRESETTITLE[] ftitle;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=30)]
        public DSPControllerUI.PRESETTITLE[] utitle;
    }

    /// <summary>
    /// A uint and three bytes make 7 bytes, padded to 8.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4), ComVisible(true)]
    public struct MINPUT
    {
        public uint vu8_clipflags24;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=1)]
        public byte[] stateflags;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public byte[] sens_audioin_dummy8;
    }

    [StructLayout(LayoutKind.Sequential, Pack=4), ComVisible(true)]
    public struct MLABELS
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst=0x20)]
        public string name;
    }

    [StructLayout(LayoutKind.Sequential, Pack=4), ComVisible(true)]
    public struct MLOADCHANNELDATA
    {
        public float u;
        public float i;
        public float z;
    }

    [StructLayout(LayoutKind.Sequential, Pack=4), ComVisible(true)]
    public struct MLOADDLGDATA
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public DSPControllerUI.MLOADCHANNELDATA[] oc;
    }

    /// <summary>
    /// Each 32-byte array holds 256 bits.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct MLOCKHIDEBITS
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=0x20)]
        public byte[] lockbits;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=0x20)]
        public byte[] hidebits;
    }

    /// <summary>
    /// The three bytes and clipflags end at 6, two padding bytes put voicecoil_temp9 at 8, ten
    /// floats fill 12..51, amp_led sits at 52 and stateflags at 53..55, for 56 bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4), ComVisible(true)]
    public struct MOUTPUT
    {
        public sbyte vu;
        public byte gainred_peaklim;
        public byte gainred_thermolim;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=3)]
        public byte[] clipflags;
        public uint voicecoil_temp9;
        public float u;
        public float i;
        public float z;
        public float z_min;
        public float z_max;
        public float gainred_analog;
        public float conflated_temp;
        public float thermal_headroom;
        public float supply_temp;
        public float ampblock_temp;
        public DSPControllerUI.AMP_OUTLED amp_led;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=3)]
        public byte[] stateflags;
    }

    /// <summary>
    /// Pack=2 removes the padding before the pointers. wParam sits at 12 on both 32-bit and 64-bit
    /// processes, and the struct is 28 bytes on 32-bit or 44 bytes on 64-bit, where an IntPtr is 8
    /// bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=2)]
    public struct MREQUEST
    {
        public DSPControllerUI.REQUESTTYPE request;
        public int idc;
        public DSPControllerUI.MDATATYPE type;
        public IntPtr wParam;
        public IntPtr lParam;
        /// <summary>
        /// Each LPStr field is a pointer to an ANSI string that the marshaler allocates.
        /// Marshal.DestroyStructure frees these copies after StructureToPtr.
        /// </summary>
        [MarshalAs(UnmanagedType.LPStr)]
        public string pszKeyword;
        [MarshalAs(UnmanagedType.LPStr)]
        public string pszBoard;
    }

    [StructLayout(LayoutKind.Sequential, Pack=4), ComVisible(true)]
    public struct MSTRING
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst=0x80)]
        public string str;
    }

    /// <summary>
    /// 104 bytes of DEV, two 8-byte MINPUTs and two 56-byte MOUTPUTs give 232 bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4), ComVisible(true)]
    public struct MSUPERMETER_READING
    {
        public DSPControllerUI.DEV device;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public DSPControllerUI.MINPUT[] input;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public DSPControllerUI.MOUTPUT[] output;
    }

    /// <summary>
    /// online lands at 8 after one padding byte, and the byte arrays and state-flag records run
    /// 12..25, padded to 28.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4), ComVisible(true)]
    public struct MSUPERVISIONDLGDATA
    {
        public int gposwtch;
        public byte amplifierstate;
        public byte amplifierstatedetect;
        public byte amplifierstatelogging;
        public int online;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=3)]
        public byte[] logging;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=3)]
        public byte[] devicedetect;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public DSPControllerUI.INPUTSTATEFLAGS[] inputdetect;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public DSPControllerUI.OUTPUTSTATEFLAGS[] outputdetect;
    }

    [StructLayout(LayoutKind.Sequential, Pack=4), ComVisible(true)]
    public struct MSWEEPRESULT
    {
        public int tol;
        public float fex;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=2)]
        public DSPControllerUI.SWEEPRESULTVALUES[] r;
    }

    /// <summary>
    /// Five 4-byte fields make 20 bytes; not exposed to COM.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct MTESTGENDLGDATA
    {
        public int enable;
        public uint mode;
        public float freq;
        public float gain;
        public uint type;
    }

    [StructLayout(LayoutKind.Sequential, Pack=4), ComVisible(true)]
    public struct MUI
    {
        public float u;
        public float i;
    }

    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct OUTPUTCHANSETTING
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst=30)]
        public string name;
        public ushort pilot_testgen_dcms_rx_mask;
        public float pilot_threshold;
        public float pilot_level;
        public float testgen_level;
        public DSPControllerUI.LOADRANGE loadrange;
        public DSPControllerUI.THRM_HR_TRS thrm_hr_trs;
    }

    [StructLayout(LayoutKind.Sequential, Pack=4), ComVisible(true)]
    public struct OUTPUTSTATEFLAGS
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=3)]
        public byte[] flags;
    }

    /// <summary>
    /// Each value from 0 to 24 appears exactly once; CONFIGLEDS is 0x15 here but 13 in CMD, so do
    /// not cast between the two enums.
    /// </summary>
    public enum PARAMETER
    {
        CONFIGLEDS = 0x15,
        CONFIGURATION = 0x17,
        DESCRIPTION = 0x18,
        DEVICEBITS = 0x12,
        DEVICEMODEL = 4,
        DEVICESETTING = 7,
        FIRBYPASS = 5,
        INPUTBITS = 0x13,
        INPUTCHANSETTING = 8,
        IPADDRESS = 10,
        LEVEL = 1,
        MCONFIGURATION = 14,
        MFINGERPRINT = 0x10,
        MSUPERVISION = 15,
        MUTE = 3,
        OUTPUTBITS = 20,
        OUTPUTCHANSETTING = 9,
        PRESETTITLE = 12,
        REVISION = 0,
        SMPRATE = 11,
        SPEAKER = 6,
        TEMPLIMITERBYPASS = 0x16,
        TEST = 0x11,
        TRIM = 13,
        UPTIME = 2
    }

    /// <summary>
    /// Holds at most 29 characters plus the terminator; MFINGERPRINT embeds 90 of these.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=2)]
    public struct PRESETTITLE
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst=30)]
        public string s;
    }

    /// <summary>
    /// The type of MREQUEST.request; the values run 0 to 4 with no gaps.
    /// </summary>
    public enum REQUESTTYPE
    {
        DONE = 0,
        FUNCTION = 4,
        READ = 1,
        UNKNOWN = 3,
        WRITE = 2
    }

    /// <summary>
    /// Two ints before the 64-byte prm make 72 bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct RXJOB
    {
        public int id;
        public int time10_fcnt6;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=0x40)]
        public byte[] prm;
    }

    /// <summary>
    /// Six floats and an int make 28 bytes; GPIPRM_MEAS embeds it at offset 4.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct SWEEPMEASUREREQUEST
    {
        public float level;
        public float f_start;
        public float f_stop;
        public float q;
        public float settletime;
        public float iris_timestamp;
        public int id16_steps8_linear_solo_pre;
    }
}
