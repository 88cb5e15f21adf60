/*
 * Declares the managed mirrors of the device's DSP parameter blocks, from a single EQ band up to a
 * whole output channel, laid out so they can be marshaled to and from unmanaged memory. The enums
 * give the codes stored in those blocks. The structs nest so that OUTPUTCHANNEL holds two EQ
 * banks, two delays, crossover, FIR and dynamics data. Explicit Pack values fix the padding, so
 * changing a field's type, order or pack shifts the offset of every later field.
 */
using System;
using System.Runtime.InteropServices;

namespace DSP
{
    /// <summary>
    /// Values are bit flags: AB is A and B together (0x80 | 0x40 = 0xC0), so a test for either
    /// single bit also matches AB.
    /// </summary>
    public enum ROUTING_TYPE
    {
        AB = 0xC0,
        A = 0x80,
        B = 0x40,
        NONE = 0
    }

    public enum DELAYUNIT
    {
        MS,
        SMP,
        FEET,
        INCH,
        MTR,
        CM,
        US,
        SEC
    }

    /// <summary>
    /// Members after LOSHELV count up from 1, so HISHELV is 2 and NOTCH is 9; SYMMETRICAL_Q shares
    /// 0 with PEQ.
    /// </summary>
    public enum FILTERTYPES
    {
        PEQ = 0,
        SYMMETRICAL_Q = PEQ,
        LOSHELV = 1,
        HISHELV,
        HIPASS,
        LOPASS,
        ALLPASS,
        PROPORTIONAL_Q,
        CONSTANT_Q,
        BANDPASS,
        NOTCH,
        // A band switched off; the EQ windows keep its type when flattening (one state, two names in the windows).
        OFF,
        BLANK = OFF
    }

    public enum SLOPE_TYPES
    {
        NULL_SLOPE,
        SIX_DB_SLOPE,
        TWELVE_DB_SLOPE
    }

    // XOVERTYPE: the crossover codes stand in XOVER.cs (THRU ... LINKWITZ_TWENTYFOUR_DB), which the windows use.

    public enum FIRTYPES
    {
        /// <summary>
        /// LOPASS to M_BANDPASS take 0 to 5. The remaining members carry explicit values out of
        /// declaration order, so compare them by name, not by range.
        /// </summary>
        LOPASS,
        HIPASS,
        BANDPASS,
        M_LOWPASS,
        M_HIPASS,
        M_BANDPASS,
        DEF_DC = 123,
        DEV_EV = 39,
        DEF = 255,
        NEW_DIALOG = 67,
        USER = 17 
    }

    public enum COMPRESSORTYPE
    {
        R1_1,
        R14_1,
        R1_2,
        R1_4,
        R1_8
    }

    public enum LIMITERTYPE
    {
        USER,
        HI,
        MID,
        LO,
        SUB
    }

    /// <summary>
    /// With Pack = 1 no padding is inserted. Bool marshals by default as a 4-byte BOOL and the
    /// enums as ints, so each band takes 24 bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct EQPARAMETER
    {
        public bool bypass;
        public FILTERTYPES type;
        public float freq;
        public float gain;
        public float quality;
        public SLOPE_TYPES slope;
    };

    /// <summary>
    /// The header is followed directly by one byte of bits and an inline coefficient block of 2 *
    /// 0x300 + 3 = 1539 bytes; both arrays are stored by value, not as pointers.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct FIRPARAMETER
    {
        public FIRHEADER firheader;
        [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[] bits;
        [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = 2 * 0x300 + 3)]
        public byte[] coeff;
    }

    /// <summary>
    /// Pack = 4 puts one padding byte after type, so order sits at offset 2 and fs at offset 4. The
    /// header is an inline array of 0x29 (41) characters.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct FIRHEADER
    {
        public byte type;
        public short order;
        public float fs;
        public float fhp;
        public float flp;
        public float slope;
        [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = 0x29)]
        public char[] header;
    };

    /// <summary>
    /// Pack = 4: seven 4-byte fields, four shorts and two bytes give 28 + 8 + 2 = 38 bytes, padded
    /// to 40.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct MTHERMOLIMITER
    {
        public int bypass;
        public float r_vc;
        public float c_vc;
        public float r_m;
        public float c_m;
        public float z;
        public float brms;
        public short ctime;
        public short atime;
        public short rtime;
        public short t_max;
        public byte t_wall;
        public byte t_knee;

    }

    /// <summary>
    /// Pack = 1 keeps gain right after the 2-byte flags, for 2 + 2 × 4 = 10 bytes; default packing
    /// would give 12.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct MROUTING
    {
        public Int16 flags;
        [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = 2)]
        public float[] gain;
    }

    [System.Runtime.InteropServices.StructLayoutAttribute(System.Runtime.InteropServices.LayoutKind.Sequential, Pack = 4)]
    public struct MLIMITER
    {
        public bool bypass;
        public float threshold;
        public float release;
        public float attack;
        public LIMITERTYPE type;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct MDYNAMICS
    {
        public MTHERMOLIMITER thermolimiter;
        public MLIMITER limiter;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct MXOVERFILTER
    {
        public XOVERTYPE type;
        public float freq;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct MDELAY
    {
        public bool bypass;
        public float delayvalue;
        public DELAYUNIT unit;
    };

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct MCOMPRESSOR
    {
        public bool bypass;
        public COMPRESSORTYPE type;
        public float threshold;
        public float attack;
        public float release;
    }

    /// <summary>
    /// No layout attribute, so the C# sequential default applies. The eqs array marshals as a fixed
    /// inline block of ten bands, whatever nrofeq holds.
    /// </summary>
    public struct EQBANK
    {
        public int nrofeq;

        [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = 10)]
        public EQPARAMETER[] eqs;    // MAX_PEQ_PER_EQBANK = 10
    }

    public struct GRAPHICEQBANK
    {
        public int nrofeq;

        [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = 31)]
        public EQPARAMETER[] eqs;    // MAX_PEQ_PER_GRAPHICEQBANK = 31
    }

    public struct FILTERCOEFF
    {
        public double a1;
        public double a2;
        public double b0;
        public double b1;
        public double b2;
    }

    public struct OUTPUTCHANNEL
    {
        public EQBANK channeleqb;           // EQualizer parameters Speaker equalizer
        public EQBANK arrayeqb;             // EQualizer parameters Array equalizer
        public MDELAY channelmdly;          // Signal delay parameters Speaker
        public MDELAY arraymdly;            // Signal delay parameters Array
        public XOVEREXPARAMETER xov;        // xover        
        public FIRPARAMETER firparameter;   // Linear phase filter parameter
        public MDYNAMICS dynamics;

        public float level;
        public Int32 configleds;
        /// <summary>
        /// ByValTStr reserves 18 characters including the terminating null, so at most 17
        /// characters of text are kept.
        /// </summary>
        [MarshalAsAttribute(UnmanagedType.ByValTStr, SizeConst = 18)]
        public string description;    
    }
}
