using System;
using System.Runtime.InteropServices;

namespace DSPControllerUI
{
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

    /// <summary>
    /// Returns an integer value and nothing else.
    /// </summary>
    public interface ITierInfo
    {
        int Value();
    }

    #region Native Administration
    // Invoked through the native interface "DSP.IRISCommReceiver".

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

#if !SOLRENOR
    /// <summary>
    /// Pack = 2 changes field offsets compared with the Pack = 4 mirrors, so the native definition
    /// has to use the same packing.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 2)]
    public struct MNAME
    {
        /// <summary>
        /// Holds 29 characters plus the terminator.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 30)]
        public System.String s;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 2)]
    public struct MNAMES
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 30)]
        public System.String name;
        /// <summary>
        /// The marshaller expects exactly 8 entries; a shorter or null array does not produce the
        /// 8-slot layout.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public MNAME[] ic;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 2)]
    public struct MREQUEST
    {
        /// <summary>
        /// wParam and lParam are IntPtr, so the struct size and the offsets after them differ
        /// between 32-bit and 64-bit processes, and the native side has to match the bitness.
        /// </summary>
        public REQUESTTYPE  request;
        public int          idc;               // Assigned value.
        public MDATATYPE    type;              // Database type.
        public IntPtr       wParam;            // Multipurpose argument.
        public IntPtr       lParam;            // Multipurpose argument.
        /// <summary>
        /// The marshaller passes the two LPStr fields as pointers to ANSI copies, so characters
        /// outside the ANSI code page do not survive the conversion.
        /// </summary>
        [MarshalAs(UnmanagedType.LPStr)]
        public System.String pszKeyword;
        [MarshalAs(UnmanagedType.LPStr)]
        public System.String pszBoard;
    }
#endif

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
#if SOLRENOR
        // SolreNor's commands that no other copy of this enum holds, ahead of GraphicMILANO's so
        // their values stay as SolreNor sends them; their values in the TGXRemoteAmpsUI host are unknown.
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
#endif
        // The graphic-EQ plug-in (GraphicMILANO) sends these; appended, as the note above asks.
        GAIN,
        EQQUALITY,
        EQTYPE,
        BYPASS,
        CAPTION,
        GRAPHICSEQ,
    }
    #endregion

    #region Native Flagbits
    // Invoked through the native interface.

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

    // Invoked through the native interface.
    enum CONFIGURATION_BIT : int
    {
        /// <summary>
        /// These are bit positions, not masks; test with (value &gt;&gt; 7) &amp; 1 or value &amp;
        /// (1 &lt;&lt; 7).
        /// </summary>
        ADCLIP  = 7,
        AESERROR= 6,
        AESLOCK = 5,
    }

    // Invoked through the native interface.
    enum DEVICESETTING_BIT:int
    {
        /// <summary>
        /// These are bit positions as well, so AES corresponds to mask 0x20 and PAD to 0x10.
        /// </summary>
        AES     = 5,
        PAD     = 4,
    }
    #endregion

    #region Native Mirrors
    // Invoked through the native interface.
    // Members needs to match native structure.

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct GPOPRM_PRESET
    {
        /// <summary>
        /// Under Pack = 4 the byte arrays follow dirty with no padding, giving a 25-byte layout
        /// that trailing padding rounds up to 28.
        /// </summary>
        public byte dirty;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public byte[] user;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public byte[] owner;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public byte[] factory;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct GPOPRM_TEMP
    {
        public float celsius;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible (true)]
    public struct LCDLINE
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 30)]
        public byte[] b;
    }

#if !SOLRENOR
    [StructLayout (LayoutKind.Sequential, Pack = 4)]
    [ComVisible (true)]
    public struct MLOADCHANNELDATA
    {
        public float    u;
        public float    i;
        public float    z;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible (true)]
    public struct MLOADDLGDATA
    {
        /// <summary>
        /// The marshaller expects exactly 8 elements of 12 bytes each (three floats).
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public MLOADCHANNELDATA[] oc;
    }
#endif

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
#if SOLRENOR
        // SolreNor's fields (their place in the host's block is unknown): amplifier mode per
        // channel pair and drive per channel, eight bytes each as SolreNor's DEVICE allocates them.
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public byte[] ampmode;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public byte[] ampdrive;
#endif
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
#if SOLRENOR
        // SolreNor's supervision fields (place in the host's block unknown): the pilot tone
        // generator and the end-of-line load range.
        public bool          pilotgenerator_enable;
        public float         pilotgenerator_level;
        public MLOADRANGE    eolloadrange;
#endif
    }

#if !SOLRENOR
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible (true)]
    public struct MLOADRANGE
    {
        public float min;
        public float max;
    }
#endif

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
#if SOLRENOR
        // SolreNor's alarm preset (0-19 user, 20 factory, as the signal flow view shows it); place
        // in the host's block unknown.
        public ushort   alarmpreset;
#endif
    }

#if !SOLRENOR
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible (true)]
    public struct MINPUTSETTING            // Share number of MINPUTSOURCE.
    {
        /// <summary>
        /// source_check holds 3 bytes, while source_trim and source_label each hold 20 entries;
        /// these counts have to match the native arrays.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public  byte[] source_check;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 20)]
        public  float[] source_trim;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 20)]
        public  MSOURCELABEL[] source_label;
    }
#endif

    /// <summary>
    /// Factory arrays hold 60 entries and user arrays 30; f, fcfg and ftitle line up by index, and
    /// u, ucfg and utitle do the same.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct MFINGERPRINT
    {
        public int requestfp;
        public int readfp;
        public int localfp;
        public int audible;

        // Factory presets.
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 60)]
        public int[]  f;

        // User presets.
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 30)]
        public int[]  u;

        // Factory presets.
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 60)]
        public byte[] fcfg;

        // User presets.
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 30)]
        public byte[] ucfg;

        // Factory presets.
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 60)]
        public PRESETTITLE[] ftitle;

        // User presets.
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 30)]
        public PRESETTITLE[] utitle;
    }

#if !SOLRENOR
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible (true)]
    public struct MINPUTSOURCE_DATA
    {
        public int          ds;               // Used to determine which devices to display.
        /// <summary>
        /// Each bool here marshals as 4 bytes by default.
        /// </summary>
        public bool         visible;          // Used to determine which inputsource data to display.
        public bool         tgx;
        public bool         aespresent;       // Used to determine if AES input is present.
        public bool         online;           // Used to set text color on logselect page.

        public uint         nrofchannels;     // Not used in display/metering, only fg/bg fader.

        /// <summary>
        /// The arrays below have fixed counts of 20 and 3 slots, matching MINPUTSETTING, and must
        /// be allocated at these exact lengths.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 20)]
        public float[] source_trim;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 20)]
        public MSOURCELABEL[] source_label;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 20)]
        public float[] vu;            // Peak value in dBu.

        /// <summary>
        /// These single-element arrays reserve one slot each.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[] failoverstate;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public MSELECTION[] selection;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public float[] failovertime;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public float[] fallbacktime;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[] failovermode;

        // Signal statuses.
        // pilot frequency
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 20)]
        public float[] pilotfreq;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 20)]
        public float[] pilotthresh;
        // flags
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public byte[] pilotcheck;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public byte[] pilotdetect;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public byte[] interfacecheck;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public byte[] interfacefail;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible (true)]
    public struct MLABELS
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
        public System.String name;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct MLOCKHIDEBITS
    {
        /// <summary>
        /// Each array is 32 bytes, giving 256 bits of lock flags and 256 bits of hide flags.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public byte[] lockbits;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public byte[] hidebits;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible (true)]
    public struct MSELECTION
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public byte[] primary;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public byte[] failover;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible (true)]
    public struct MOUTPUT
    {
        /// VU reading.
        public sbyte vu;                 // fase inverterad.
        public float gainred_peaklim;
        public float gainred_thermolim;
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
        public AMP_OUTLED amp_led;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public byte[] stateflags;
    }
#endif

    /// <summary>
    /// No StructLayout attribute is given, so the default sequential layout with default packing
    /// applies.
    /// </summary>
    struct LINEARRAYEQBANK
    {
        public int nrofeq;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
        public DSP.EQPARAMETER[] eqs;
    }

#if !SOLRENOR
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible (true)]
    public struct MSTRING
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 128)]
        public System.String str;
    }

    /// <summary>
    /// No StructLayout attribute is given, so the default sequential layout applies; the label
    /// holds 19 characters plus the terminator.
    /// </summary>
    [ComVisible(true)]
    public struct MSOURCELABEL
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 20)]
        public System.String str;
    }
#endif
    #endregion

    #region Native Dante Administration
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
    #endregion

    #region Native Dante Status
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
    #endregion

    #region Native GPI/GPO
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct GPIPRM_PRESET
    {
        public System.Int16 index;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct GPIPRM_MEAS
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public byte[] channelmask;
        public SWEEPMEASUREREQUEST meas;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct GPIPRM_TESTGEN
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public byte[] channelmask;
        public byte on;
        public byte mode;
        public byte solo;
        public byte pre;
        public float frequency;
        public float level;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct GPIPRM_POWER // Tristate.
    {
        /// <summary>
        /// The field holds a single byte, where 0 means conflate and 1 means break.
        /// </summary>
        public byte swtch; // 0 = conflate, 1 = break
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct GPIPRM_MEMO
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public byte[] clear;

        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public byte[] toggle;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct INPUTSTATEFLAGS
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[] flags;
    }

    /// <summary>
    /// Data structure for management of all the GPIO parameters 
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct GPIOPRM_PRM
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public byte[] channelmask;  //  2-bytes, internal device channels - TRIMs also
        public byte type;           //  1-byte, PRMxxx enumerations - VU enumerations
        public byte idx;            //  1-byte, index for tables - vu.idx & vu.valpercentile
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 60)]
        public byte[] value;        // 60-bytes, settings structure {levels, labels, etc}
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct GPICFG
    {
        /// <summary>
        /// A single Int32 holds several packed fields whose layout the name reflects; the bit
        /// positions are set by the native side.
        /// </summary>
        public Int32 time10_fcnt6;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 64)]
        public byte[] prm;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct GPOCFG
    {
        public Int32 time10_fcnt6_inv_sync;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 64)]
        public byte[] prm;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct GPOPRM_VU
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public byte[] channelmask;
        /// <summary>
        /// A sbyte db limits the threshold to the range -128 to 127.
        /// </summary>
        public byte selection;// primary input_a, failover input_b, max inputs_all.
        public sbyte db;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct GPOPRM_MEMO
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public byte[] mask;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public byte[] value;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct GPOPRM_GPI
    {
        public byte index;
    }

    /// <summary>
    /// Data structure used for output of bistable light data
    /// Needs to match native structure.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct GPOPRM_STATEFLAGS
    {
        /// <summary>
        /// These 8 bytes use the same bit meanings as DEVICESTATUS.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public byte[] device; // same enumerations as DEVICESTATUS.
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public CHANNELFLAGS[] channel;
    }
    #endregion

    #region Native DATATYPES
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

    public enum LOG : int
    {
        FAULT_DISPLAY           = 0,     // General display error.
        THERMAL_WARNING         = 1,     // Poor cooling or temperature sensor fault.
        NETWORK                 = 2,     // Network event error.
        CHA_PROTECT_REDUCTION   = 3,     // Speaker protection warning.
        CHA_PROTECTION_MUTE     = 4,     // Speaker protection warning.
        CHA_SHORTED_LOAD_LO     = 5,     // Speaker short or amp hardware fault.
        CHA_OPEN_LOAD_HI        = 6,     // Missing speaker or amp hardware fault.
        CHA_INPUT_PILOT_DETECTION= 7,
        CHA_OUTPUT_PILOT_DETECTION=8,
        CHA_THERMALHEADROOM     = 9,
        CHB_PROTECT_REDUCTION   = 10,
        CHB_PROTECTION_MUTE     = 11,
        CHB_SHORTED_LOAD_LO     = 12,
        CHB_OPEN_LOAD_HI        = 13,
        CHB_INPUT_PILOT_DETECTION=14,
        CHB_OUTPUT_PILOT_DETECTION=15,
        CHB_THERMALHEADROOM     = 16,
        AMPLIFIER_STATE         = 17,
        /// <summary>
        /// E_MAXLOG comes out as 18, the number of log entries, and works as a count or bound
        /// rather than a log type.
        /// </summary>
        E_MAXLOG

    }
    #endregion
}
