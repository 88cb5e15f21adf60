using System;
using System.Runtime.InteropServices;

// The types of 011 DSPControllerUI.cs that SolreNor's own DSPControllerUI.cs lacks, copied here
// because 011's file cannot be compiled into SolreNor as a whole: it repeats some twenty of 023's
// structs in older layouts. SolreNor's CMD is 011's list with the commands only SolreNor sends
// appended.
namespace DSPControllerUI
{
    [ComVisible (true)]
    public enum CMD : int     // Mimic the ir16cmd structure.
    {
        /// <summary>
        /// These values are positional and are exposed to COM, so new commands belong at the end;
        /// inserting one renumbers every command after it.
        /// </summary>
        CONFIGURATION,
        MASTEREQ,
        CHANNELEQ,
        LINEARRAYEQ,
        MASTERDELAY,
        CHANNELDELAY,
        LINEARRAYDELAY,
        OUTPUTDELAY,
        XOVEREX,
        FIRHEADER,
        FIRBYPASS,

        MUTE,
        LEVEL,
        CONFIGLEDS,

        DESCRIPTION,
        SPEAKER,
        SPEAKERPROTECTION,
        LIMITER,

        LOAD,
        SWEEPRESULT,
        DELAYTEMP,

        PRESETTITLE,
        ROUTING,
        DIRTYFLAG,
        LOADPRESET,
        TRIM,
        TESTGENTYPE,
        TESTGENFREQ,
        TESTGENMODE,
        TESTGEN,
        FIR,
        DEVICESETTING,
        PILOTTONE_ENABLE,
        PILOTTONE_LEVEL,
        PILOTDETECT_NOTCH,
        PILOTDETECT_THRESHOLD,

        GPO,
        GPICFG,
        RXJOBCFG,
        GPOCFG,
        TXJOBCFG,
        HEADROOM,
        SUPERVISION,
        PRESETTITLES,
        SAVEPRESET,
        INITIALPRESET,
        IMPORTPRESET,
        EXPORTPRESET,
        CLEARREF,
        SETREF,
        IMPREF,
        EXPREF,
        CLEAR,
        TOLERANCE,
        LOADRANGE,
        RESETLOADMEAS,
        SUPERMETER_READING,
        IMPORTSPEAKERSETTING,
        EXPORTSPEAKERSETTING,
        POWERDELAY,
        CLOCKSTATUS,
        DEVICESTATUS,
        DANTE_SUBSCRIPTION,
        CLRSTATEFLAGS,

        CLOSE,

        AUDIOINPUT,

        XOVERLINKAB,
        BREAKIN,
        OWNERPASSWORD,
        OWNERLOGON,
        OWNERLOGOFF,
        CHANNELNAME,
        DEVICENAME,
        SIDECHAIN_LIMITER_ACTIVE,
        SIDECHAIN_LIMITER,
        ASYMMETRICEQ,

        SELECTION,
        INPUTSOURCE_DATA,
        INPUTSOURCE_DATA_PRIMARY,
        INPUTSOURCE_DATA_FAILOVER,
        INPUTSOURCE_DATA_SOURCELABEL,
        INPUTSOURCE_DATA_SOURCETRIM,
        INPUTSOURCE_DATA_PILOTCHECK,
        INPUTSOURCE_DATA_INTERFACECHECK,
        INPUTSOURCE_DATA_PILOTFREQ,
        INPUTSOURCE_DATA_PILOTTHRESH,
        INPUTSOURCE_DATA_MODE,
        INPUTSOURCE_DATA_FAILOVERTIME,
        INPUTSOURCE_DATA_FALLBACKTIME,
        INPUTSOURCE_DATA_FAILOVER_TEST,
        INPUTSOURCE_DATA_PRIMARY_TEST,
        SWEEPREQUEST,
        RESET_ONTIME,

        BREAKERVALUE,
        AMPGAIN,
        ARRAYTRIM,
        ARRAYPOLARITY,

        // SolreNor's commands that no copy of this enum holds. Appended so no value above shifts;
        // their values in the TGXRemoteAmpsUI host are unknown.
        GLOBALCHECK_DATA,
        STATEFLAGS_DATA,
        STFLAGINVERT,
        WARNINGMASK,
        GPIO_GPIDATA,
        GPIO_GPODATA,
        GPIO_GPIOCONFIG,
        GPIO_RXJOBDATA,
        GPIO_TXJOBDATA,
        GPIO_DATA,
        GPIO_GPIOPINS,
        SWEEPCONFIGLEVEL,
        SWEEPCONFIGSTARTFREQ,
        SWEEPCONFIGSTOPFREQ,
        AMPMODE,
        AMPDRIVE,
        CHANNELLABEL,
        SAMPLERATE,
        CONFIG_LOCK,
        CONFIG_UNLOCK,
        ALARMPRESET,
        EOLLOADRANGE,
        REFSWEEPREQUEST,
        COPYPRESET,
        PASTEPRESET,
        INPUTSOURCE_DATA_VU,
        OPEN_OCA_SCAAN,
    }

    // Invoked through the native interface.
    public struct CharBuffer
    {
        /// <summary>
        /// The marshaller copies at most 255 characters plus a terminator into this 256-element
        /// inline buffer, so longer text is cut off.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
        public System.String s;
    }

    // Optimized for communication with backend DSP dataset (i.e. DATATYPE does not contain all DSP dataset id's).
    public enum DATATYPE : int
    {
        /// <summary>
        /// Members take their values from declaration order starting at zero, so inserting or
        /// reordering entries shifts every later id seen by the native side.
        /// </summary>
        MASTEREQ,
        CHANNELEQ,
        LINEARRAYEQ,
        LINEARRAYDELAY,
        GRAPHICEQ,
        MASTERDELAY,
        OUTPUTDELAY,
        MXOVER,
        MDYNAMICS,
        FIRHEADER,
        FIRDATA,
        MREQUEST,
        MROUTING,
        ASYMMETRICEQ,

        // Virtual channels.
        GRAPHICEQ_QUAL,
        GRAPHICEQ_TYPE,
        GRAPHICEQ_BYPASS,
        GRAPHICEQ_GAIN,

        SPEAKER,
    }

    [Flags]
    public enum DSB : ushort // Corresponds to ir16dsb.
    {
        /// <summary>
        /// Some members cover several bits: testgenmode takes two bits (0x0003) and dcms_mode two
        /// (0x0060), so read them by masking rather than by testing HasFlag on a single value.
        /// </summary>
        testgenmode      = 0x0003,
        audio_input      = 0x0004,
        analog_damp      = 0x0008,
        editmode         = 0x0010,
        dcms_mode        = 0x0060,
        dcms_rx_mask     = 0x0080,
        /// <summary>
        /// dcms_id takes the whole upper byte; for example (flags &amp; 0xff00) &gt;&gt; 8 gives an
        /// id from 0 to 255.
        /// </summary>
        dcms_id          = 0xff00,
    };

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible (true)]
    public struct LCDLINE
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 30)]
        public byte[] b;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible (true)]
    public struct MCONFIGURATIONDLGDATA
    {
        /// <summary>
        /// The ByValTStr fields below reserve fixed widths (32, 256, 128 and 64 bytes), and every
        /// field offset after them depends on those widths.
        /// </summary>
        public int ds;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
        public System.String devicetype;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
        public System.String revision;
        public int uptime;
        public int ontime;
        /// <summary>
        /// Arrays assigned to this field must be exactly 6 bytes and the ip array exactly 4, or
        /// marshalling does not produce the fixed layout.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
        public byte[] mac;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
        public byte[] ip;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[] gpi;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 128)]
        public System.String audioinput;
        public float aessamplerate;
        public byte  cbpconfig;
        public byte  cbpsetting;

        public float powerdelay;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
        public System.String sensitivity;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
        public System.String breaker;
        // SolreNor's fields no copy holds (their place in the host's block is unknown): amplifier
        // mode per channel pair and drive per channel, eight bytes each as DEVICE allocates them.
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public byte[] ampmode;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public byte[] ampdrive;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible (true)]
    public struct MCHANNELSETTING
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 30)]
        public System.String name;
        /// <summary>
        /// A C# bool marshals by default as a 4-byte Win32 BOOL, so the native side has to use a
        /// 4-byte field here, not a 1-byte bool.
        /// </summary>
        public bool          generator_enable;
        public float         generator_level;

        /// <summary>
        /// The embedded structs are laid out inline, so changing their fields shifts the size of
        /// this struct and of every MCHANNELSETTING array.
        /// </summary>
        public MLOADRANGE    loadrange;           // Factory setting only !
        public MTHRM_HR_TRS  thrm_hr_trs;         // Factory setting only !
        // SolreNor's supervision fields no copy holds (place in the host's block unknown): the
        // pilot tone generator and the end-of-line load range.
        public bool          pilotgenerator_enable;
        public float         pilotgenerator_level;
        public MLOADRANGE    eolloadrange;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible (true)]
    public struct MDEVICESETTING
    {
        public uint     version;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 30)]
        public System.String name;
        public ushort   initialpreset;
        public ushort   loadedpreset;
        public float    airtemperature;
        public float    generator_sine_freq;
        public byte     generator_mode;
        /// <summary>
        /// The two bools each marshal as 4 bytes, so they sit after generator_mode at 4-byte
        /// alignment rather than packed into single bytes.
        /// </summary>
        public bool     generator_post;
        public bool     generator_mix;
        public float    samplerate;                  // Factory setting only !
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public float[]  amp_gain;                    // Factory setting only !
        public float    breaker_rating;              // Factory setting only !

        public MINPUTSETTING input;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public MCHANNELSETTING[] oc;
        // SolreNor's alarm preset (0-19 user, 20 factory, as the signal flow view shows it); place
        // in the host's block unknown.
        public ushort   alarmpreset;
    }

    // Dante device status. Flags must match dante flags but you can add new flags after that.
    [ComVisible(true)]
    public enum DEVICESTATUS
    {
        /// <summary>
        /// Each value is a distinct bit, so statuses are combined with |; new flags go above 1
        /// &lt;&lt; 4 to avoid clashing with existing bits.
        /// </summary>
        BACKENDALIVE = 1 << 0,   // Not really; implies that topside has connected.
        DEVICEDETECTED = 1 << 1,
        DEVICEONLINE = 1 << 2,
        DEVICEPOWERED = 1 << 3,   // Dante power dependent (PHANTOM)
        DEVICEPRESETDIRTY = 1 << 4, // Not Dante state dependent.
    }

    /// <summary>
    /// Pack = 4 only matters for the byte arrays at the end; they give 4 + 6 = 10 bytes, which
    /// round up to 24 in total together with the three uints.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MDANTE_INTERFACE_STATUS
    {
        // IN
        public uint linkspeed;      // Mbit/s, all other units are kbit/s.
        public uint txutil;         // kbit/s.
        public uint rxutil;         // kbit/s.

        // OUT
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
        public byte[] ip;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
        public byte[] mac;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MDANTE_DEVICE_STATUS
    {
        // IN
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
        public System.String device;

        /// <summary>
        /// Zero means inactive, and any nonzero value means active.
        /// </summary>
        public byte active;     // 0 = inactive, active others.
        public uint latency;     // Current latency in us.    
        public uint latency_max; // Max latency in us.    
        /// <summary>
        /// Under Pack = 4 the struct is padded after the ushort so that the interfacedata array
        /// that follows is aligned.
        /// </summary>
        public ushort fpp;         // Frames Per Packet

        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public MDANTE_INTERFACE_STATUS[] interfacedata;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MDANTE_DEVICE_CLOCK_STATUS
    {
        // IN
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
        public System.String device;   // "LOCAL": for backend only.

        /// <summary>
        /// This field takes three values (0, 1 or 2), so it is not a true/false flag.
        /// </summary>
        public ushort prefmaster;     // boolean: 0 (not pref), 1 (pref), 2 (local system)
        public ushort ispreferredmaster; // Adjusted for inheritance.
    }

    /// <summary>
    /// Pack = 2 with a single 64-byte string gives a 64-byte struct.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 2)]
    public struct DANTESUBSCRIPTION
    {
        // IN
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
        public System.String label;

    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct INPUTSTATEFLAGS
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[] flags;
    }

    /// <summary>
    /// These values have to stay equal to the native enumeration; they are explicit and not
    /// consecutive, so do not renumber them.
    /// </summary>
    public enum MDATATYPE : int     // Manual mirror of DSP.IR16DAT.MDATATYPE
    {
        TYPE_INT    = 5,     // int32
        TYPE_FLOAT  = 9,     // float
        TYPE_STRING = 11,     // C-style string
        TYPE_FIR    = 42,
        TYPE_MEMORY = 43,   // Memory pointer/block.
    }


    // From 011 DSPDatadef.cs and IRISCommAdmin.cs (the rest of those files repeats 023 types).
    [ComVisible(true)]
    [StructLayout(LayoutKind.Sequential,Pack=4)]
    public struct MTHRM_HR_TRS
    {
        public float lo;
        public float hys;
    };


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


    // Structs no part holds, shaped from SolreNor's callers.

    /// <summary>A whole device preset as the host copies and pastes it (COPYPRESET/PASTEPRESET):
    /// its size and 73220 data bytes, put on the clipboard as "TGXPRESETDATA".</summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MDEVICEPRESET
    {
        public int size;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 73220)]
        public byte[] data;
    }

    /// <summary>A MAC address, six bytes (AmplifierList prints it as 01:23:04:56:AB:CD).</summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MACADDESS
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
        public byte[] b;
    }

    /// <summary>The state flags of one channel, a bit field of four bytes (supervisionwindow allocates them so).</summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MCHANNELSSTATEFLAGS
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
        public byte[] chn;
    }
}
