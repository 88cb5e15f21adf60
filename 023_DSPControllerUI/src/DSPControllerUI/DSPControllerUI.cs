/*
 * Declares the fixed-layout value types and enums that managed code exchanges with native code
 * through P/Invoke or COM. Each struct sets its layout, pack size and inline arrays and strings so
 * that every field lands at the byte offset the native side reads. Larger records nest smaller
 * ones: a GPIO data record holds job configurations, each job holds a function code and a
 * parameter block, and the parameter block holds the bit-mask structs. A caller fills each
 * ByValArray field with an array of its SizeConst length before marshaling. ByValTStr strings are
 * cut to one character less than their size.
 */
using System;
using System.Runtime.InteropServices;

namespace DSPControllerUI {
    /// <summary>
    /// Under Pack 4, gposwtch takes bytes 0–3 and the three state bytes take 4, 5 and 6. One pad
    /// byte puts online at 8, then the logging bytes follow at 12–14 and devicedetect at 15–17.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MSUPERVISIONDLGDATA {
        public int gposwtch;
        public byte amplifierstate;
        public byte amplifierstatedetect;
        public byte amplifierstatelogging;
        public int online;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public byte[] logging;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public byte[] devicedetect;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public INPUTSTATEFLAGS[] inputdetect;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public OUTPUTSTATEFLAGS[] outputdetect;
    }
    
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MJOB_CFG_RX {
        public int id;
        public MRX_JOB job;
    }
    
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MJOB_CFG_TX {
        public int id;
        public MTX_JOB job;
    }
    
    /// <summary>
    /// Each bool marshals as a 4-byte Win32 BOOL, so ds, visible and online sit at 0, 4 and 8 and
    /// dev starts at 12. dev's 7 bytes hold 56 bits, the count in
    /// GlobalDefines.NR_OF_STFLGS_AMP_DEV, and src and chn have the same 1 and 4 byte sizes as in
    /// MSTFLAGBITS.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MINVERTFLAGS {
        public int ds;
        public bool visible;
        public bool online;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 7)]
        public byte[] dev;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[] src;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
        public byte[] chn;
    }
    
    /// <summary>
    /// A one-element ByValArray still marshals inline as a single byte, so mask is byte 0 and inv
    /// is byte 1.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MGPIOBITS {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[] mask;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[] inv;
    }
    
    /// <summary>
    /// Pack 2 lets the IntPtr and string pointer fields sit on 2-byte boundaries, so their offsets
    /// can differ from a default layout. LPStr makes the marshaler copy pszKeyword and pszBoard
    /// into separately allocated ANSI buffers and store pointers to them in the struct.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 2)]
    public struct MREQUEST {
        public REQUESTTYPE request;
        public int idc;
        public MDATATYPE type;
        public IntPtr wParam;
        public IntPtr lParam;
        [MarshalAs(UnmanagedType.LPStr)]
        public string pszKeyword;
        [MarshalAs(UnmanagedType.LPStr)]
        public string pszBoard;
    }
    
    /// <summary>
    /// Pack 1 removes all padding. The five floats fill bytes 0–19, iristimestamp 20–23, id_bits
    /// 24–25, steps 26 and linear_bits 27, for 28 bytes in all.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    [ComVisible(true)]
    public struct MSWEEPMEASUREREQUEST {
        public float level;
        public float sweepstart;
        public float sweepstop;
        public float q;
        public float settletime;
        public int iristimestamp;
        public short id_bits;
        public byte steps;
        public byte linear_bits;
    }
    
    /// <summary>
    /// The 28-byte request sits at 0 and nrofvalues_active_bits at 28. measpts starts at 32 as 256
    /// inline MUI pairs of 8 bytes each, so the record spans 32 + 2048 = 2080 bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MSWEEPMEASURERESULT {
        public MSWEEPMEASUREREQUEST sweepreq;
        public int nrofvalues_active_bits;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 256)]
        public MUI[] measpts;
    }
    
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MUI {
        public float u;
        public float i;
    }
    
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MGPO_CFG {
        public MTX_JOB job;
    }
    
    /// <summary>
    /// With no StructLayout, the C# defaults of sequential layout and ANSI char set apply.
    /// ByValTStr of size 20 stores up to 19 characters plus a terminating zero, and longer labels
    /// are cut.
    /// </summary>
    [ComVisible(true)]
    public struct MSOURCELABEL {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 20)]
        public string str;
    }
    
    /// <summary>
    /// The four bools take 4 bytes each after ds, putting gpioconfig at offset 20. The arrays then
    /// hold 6 input and 6 output configurations and 10 receive and 10 transmit jobs; the job counts
    /// match GlobalDefines.NR_OF_RX_JOBS and NR_OF_TX_JOBS.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MGPIO_DATA {
        public int ds;
        public bool visible;
        public bool tgx;
        public bool aespresent;
        public bool online;
        public MGPIO_CONFIG gpioconfig;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
        public MGPI_CFG[] gpi;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
        public MGPO_CFG[] gpo;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
        public MJOB_CFG_RX[] rxjob;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
        public MJOB_CFG_TX[] txjob;
    }
    
    /// <summary>
    /// source_check's 3 bytes occupy offsets 0–2, and one pad byte puts the 20 source_trim floats
    /// at 4. The label array follows inline at 84.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MINPUTSETTING {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public byte[] source_check;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 20)]
        public float[] source_trim;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 20)]
        public MSOURCELABEL[] source_label;
    }
    
    /// <summary>
    /// After ds and four 4-byte BOOLs, nrofchannels sits at offset 20 and the trims start at 24.
    /// The per-source arrays have 20 entries, while selection, failovertime, fallbacktime and
    /// failovermode have 8, so the two groups take different index ranges.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MINPUTSOURCE_DATA {
        public int ds;
        public bool visible;
        public bool tgx;
        public bool aespresent;
        public bool online;
        public uint nrofchannels;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 20)]
        public float[] source_trim;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 20)]
        public MSOURCELABEL[] source_label;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[] failoverstate;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public MSELECTION[] selection;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public float[] failovertime;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public float[] fallbacktime;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public byte[] failovermode;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 20)]
        public float[] pilotfreq;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 20)]
        public float[] pilotthresh;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public byte[] pilotcheck;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public byte[] pilotdetect;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public byte[] interfacecheck;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public byte[] interfacefail;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[] aeslocked;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
        public float[] samplerate;
    }
    
    /// <summary>
    /// cfg and voltage have 3 entries, the GlobalDefines.NR_OF_AMP_GPIO_PORTS count. cfg, gpo and
    /// gpi take bytes 0–4, and three pad bytes put voltage at 8.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MGPIO_CONFIG {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public byte[] cfg;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[] gpo;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[] gpi;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public float[] voltage;
    }
    
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MGPI_CFG {
        public ushort ms;
        public MRX_JOB job;
    }
    
    /// <summary>
    /// set and clr are one byte each, giving 8 bits per field.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MGPOBITS {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[] set;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[] clr;
    }
    
    /// <summary>
    /// One byte gives 8 bits, the GlobalDefines.NR_OF_STFLGS_AMP_SRC count; MSTATEFLAGS holds 20 of
    /// these.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MINPUTSOURCESTATEFLAGS {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[] src;
    }
    
    /// <summary>
    /// ByValTStr of size 32 with the default ANSI char set keeps at most 31 characters plus the
    /// terminator.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MLABELS {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
        public string name;
    }
    
    /// <summary>
    /// Two 32-byte arrays give 256 bits each and 64 bytes in total, with no padding.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct MLOCKHIDEBITS {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public byte[] lockbits;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public byte[] hidebits;
    }
    
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MLOADCHANNELDATA {
        public float u;
        public float i;
        public float z;
    }
    
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MLOADDLGDATA {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public MLOADCHANNELDATA[] oc;
    }
    
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MLOADRANGE {
        public float min;
        public float max;
    }
    
    /// <summary>
    /// time fills bytes 0–3 and the 32-byte mask (256 bits) bytes 4–35. mac's 256 six-byte entries
    /// take bytes 36–1571, so mask bit n and mac[n] share the index range 0–255.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MGLOBALCHECK {
        public float time;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public byte[] mask;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 256)]
        public MACADDESS[] mac;
    }
    
    /// <summary>
    /// The int and two 4-byte BOOLs put globalcheck at offset 12.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MGLOBALCHECK_DATA {
        public int ds;
        public bool visible;
        public bool online;
        public MGLOBALCHECK globalcheck;
    }
    
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MRX_JOB {
        public short fnct;
        public MJOB_PRM prm;
    }
    
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MSELECTION {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public byte[] primary;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public byte[] failover;
    }
    
    /// <summary>
    /// The fields hold 7 device bytes (56 bits), 1 source byte (8 bits) and 4 channel bytes (32
    /// bits), against GlobalDefines counts of 56, 8 and 31. All eight fields are bytes, so the
    /// 29-byte record has no inner padding.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MSTFLAGBITS {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 7)]
        public byte[] devflags;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 7)]
        public byte[] devinv;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[] srcmask;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[] srcinv;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[] srcflags;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
        public byte[] chnmask;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
        public byte[] chninv;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
        public byte[] chnflags;
    }
    
    /// <summary>
    /// Holds up to 127 ANSI characters plus a terminating zero.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MSTRING {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 128)]
        public string str;
    }
    
    /// <summary>
    /// output has 8 entries, the GlobalDefines.NR_OF_CHANNELS count.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MSUPERMETER_READING {
        public DEV device;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[] failover;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public MOUTPUT[] output;
    }

    /// <summary>
    /// Values are implicit, REVISION 0 through DESCRIPTION 24. Inserting or reordering a name
    /// renumbers every later member and changes what any stored or transmitted int means.
    /// </summary>
    public enum PARAMETER
    {
        REVISION,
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
        DEVICEBITS,
        INPUTBITS,
        OUTPUTBITS,
        CONFIGLEDS,
        TEMPLIMITERBYPASS,
        CONFIGURATION,
        DESCRIPTION
    }

    /// <summary>
    /// Pack 2 and a 30-character ByValTStr leave room for 29 characters plus the terminator.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 2)]
    public struct PRESETTITLE {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 30)]
        public string s;
    };
    
    /// <summary>
    /// DONE is pinned to 0, so a zero-initialised MREQUEST reads as DONE. READ, WRITE, UNKNOWN and
    /// FUNCTION follow as 1–4.
    /// </summary>
    public enum REQUESTTYPE
    {
        DONE=0,
        READ,
        WRITE,
        UNKNOWN,
        FUNCTION
    }
    
    /// <summary>
    /// Both fields start at byte 0, so writing fval and reading ival yields the float's IEEE 754
    /// bit pattern without conversion. For example, 1.0f reads back as 0x3F800000 (1065353216), and
    /// the reverse turns raw bits into a float.
    /// </summary>
    [StructLayout(LayoutKind.Explicit)]
    internal struct SingleInt32Union
    {
        [FieldOffset(0)]
        public float fval;
        [FieldOffset(0)]
        public int ival;
    }

    /// <summary>
    /// off is 0, so HasFlag(dcms_mode.off) is true for every value and off must be tested with ==.
    /// slave and master together give 0x60, which prints as "slave, master".
    /// </summary>
    [Flags]
    public enum dcms_mode
    {
        off = 0x00,
        slave = 0x20,
        master = 0x40
    };

    /// <summary>
    /// sine is 0 and so no bit: HasFlag(testgen.sine) is true for any value, and detecting sine
    /// needs ==. white | pink gives 3.
    /// </summary>
    [Flags]
    public enum testgen
    {
        sine = 0x00,
        white = 0x01,
        pink = 0x02,
    };
    
    /// <summary>
    /// Five shorts fill bytes 0–9, then the byte-only gpobits (2), gpiobits (2) and stflagbits (29)
    /// follow unpadded. channelMaskAsBitfield therefore begins at or after byte 43, padded to its
    /// element alignment.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MJOB_PRM {
        public short selectedPreset;
        public short muteState;
        public short powerState;
        public short alarmState;
        public short failoverState;
        public MGPOBITS gpobits;
        public MGPIOBITS gpiobits;
        public MSTFLAGBITS stflagbits;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public bool[] channelMaskAsBitfield;
    }

    /// <summary>
    /// ok marshals as a 4-byte BOOL, so sweepresult starts at 4, the same offset the int tolerance
    /// gives it in MREFERENCESWEEP.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MMEASUREDSWEEP
    {
        public bool ok;
        public MSWEEPMEASURERESULT sweepresult;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MREFERENCESWEEP
    {
        public int tolerance;
        public MSWEEPMEASURERESULT sweepresult;
    }

    /// <summary>
    /// dev has 7 bytes, src 20 one-byte entries and chn 8 four-byte entries, so the record is 7 +
    /// 20 + 32 = 59 bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MSTATEFLAGS
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 7)]
        public byte[] dev;

        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 20)]
        public MINPUTSOURCESTATEFLAGS[] src;

        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public MCHANNELSSTATEFLAGS[] chn;
    };

    /// <summary>
    /// invstateflags starts at 12 after ds and two BOOLs. stateflags and actualstateflags share a
    /// type, so the same indexes address the same bits in both.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MSTATEFLAGS_DATA
    {
        public int ds;
        public bool visible;
        public bool online;

        public MINVERTFLAGS invstateflags;
        public MSTATEFLAGS stateflags;
        public MSTATEFLAGS actualstateflags;
    };

    [StructLayout(LayoutKind.Sequential, Pack = 2)]
    public struct MNAME
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 30)]
        public string s;
    }

    /// <summary>
    /// Each name is a 30-byte ANSI buffer holding up to 29 characters. With 8 ic entries the record
    /// is 30 + 240 = 270 bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 2)]
    public struct MNAMES
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 30)]
        public string name;

        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public MNAME[] ic;
    }

    /// <summary>
    /// fnct sits at 0 and, after two pad bytes, inverse takes 4–7 as a BOOL and ms 8–9 before prm.
    /// MRX_JOB lacks inverse and ms, so the two job types have different layouts.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MTX_JOB
    {
        public short fnct;
        public bool inverse;
        public ushort ms;
        public MJOB_PRM prm;
    }

    /// <summary>
    /// The three BOOLs take 0, 4 and 8, putting freq at 12, gain at 16 and type at 20, for 24
    /// bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MTESTGENDLGDATA {
        public bool enable;
        public bool mix;
        public bool post;
        public float freq;
        public float gain;
        public uint type;
    }

    /// <summary>
    /// vu is a signed byte at 0 followed by three pad bytes. The twelve floats then run from
    /// gainred_peaklim at 4 to ampblock_temp at 48, so amp_led starts at 52.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MOUTPUT
    {
        public sbyte vu;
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
    };

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct OUTPUTSTATEFLAGS
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
        public byte[] flags;
    }

    /// <summary>
    /// 20 floats, 80 bytes, the same entry count as the source trim and label arrays.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MINPUTSOURCE_DATA_VU
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 20)]
        public float[] vu;
    }

    // Structs no part holds, shaped from SolreNor's callers.

    /// <summary>A whole device preset as the host copies and pastes it (COPYPRESET/PASTEPRESET):
    /// its size and 73220 data bytes, put on the clipboard as "TGXPRESETDATA".</summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MDEVICEPRESET
    {
        /// <summary>
        /// size takes offset 0 and data the 73220 bytes after it, 73224 in all.
        /// </summary>
        public int size;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 73220)]
        public byte[] data;
    }

    /// <summary>A MAC address, six bytes (AmplifierList prints it as 01:23:04:56:AB:CD).</summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MACADDESS
    {
        /// <summary>
        /// The struct aligns to 1, so arrays of it, as in MGLOBALCHECK.mac, pack at 6-byte strides.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
        public byte[] b;
    }

    /// <summary>The state flags of one channel, a bit field of four bytes (supervisionwindow allocates them so).</summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComVisible(true)]
    public struct MCHANNELSSTATEFLAGS
    {
        /// <summary>
        /// Four bytes give 32 bits, which covers GlobalDefines.NR_OF_STFLGS_AMP_CHN of 31.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
        public byte[] chn;
    }
}
