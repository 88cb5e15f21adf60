/*
 * Declares the parameter records and code enums for the DSP filters, EQ banks, crossovers, delays,
 * limiters and FIR stages, laid out for Marshal copying to and from native memory. Small leaf
 * records such as EQPARAMETER, MDELAY and MXOVERFILTER nest into larger ones. XOVERPARAMETER and
 * XOVEREXPARAMETER build a crossover, EQBANK and EQSETTING build an EQ, and OUTPUTCHANNEL and
 * MSPEAKERSETTING gather those into one channel or speaker record. The Pack values and ByValArray
 * or ByValTStr sizes fix each record's byte size, so changing a field, its order or a SizeConst
 * changes the bytes native code receives. Every enum is int-based and gives explicit numeric
 * codes.
 */
using System.Runtime.InteropServices;

namespace DSP
{
    /// <summary>
    /// Pack = 1 leaves no padding, and a bool field marshals as a 4-byte BOOL by default, so the
    /// record is 4 + 4 + 5×4 + 4 = 32 bytes. It has two frequencies and two qualities where
    /// EQPARAMETER has one of each.
    /// </summary>
    [ComVisible(true), StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct ASYMMETRICEQPARAMETER
    {
        public bool bypass;
        public FILTERTYPES type;
        public float freq1;
        public float freq2;
        public float gain;
        public float quality1;
        public float quality2;
        public SLOPE_TYPES slope;
    }

    public enum COMPRESSORTYPE : int
    {
        R1_1 = 0,
        R14_1 = 1,
        R1_2 = 2,
        R1_4 = 3,
        R1_8 = 4,
    }

    public enum DELAYUNIT : int
    {
        MS = 0,
        SMP = 1,
        FEET = 2,
        INCH = 3,
        MTR = 4,
        CM = 5,
        US = 6,
        SEC = 7,
    }

    /// <summary>
    /// No StructLayout is given, so the default sequential layout and packing apply. The eqs array
    /// always marshals as exactly 10 inline EQPARAMETER entries, whatever nrofeq holds.
    /// </summary>
    public struct EQBANK
    {
        public int nrofeq;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
        public EQPARAMETER[] eqs;
    }

    /// <summary>
    /// With Pack = 1 and bool marshaled as 4 bytes, one band is six 4-byte fields, 24 bytes in all.
    /// EQBANK, GRAPHICEQBANK and MLIMITEREQ embed it inline.
    /// </summary>
    [ComVisible(true), StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct EQPARAMETER
    {
        public bool bypass;
        public FILTERTYPES type;
        public float freq;
        public float gain;
        public float quality;
        public SLOPE_TYPES slope;
    }

    /// <summary>
    /// Combines a 10-band bank with exactly two asymmetric bands. OUTPUTCHANNEL holds two of these
    /// (channel and array) and MSPEAKERSETTING holds one.
    /// </summary>
    public struct EQSETTING
    {
        public EQBANK eqbank;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public ASYMMETRICEQPARAMETER[] asymmetriceqs;
    }

    public struct FILTERCOEFF
    {
        public double a1;
        public double a2;
        public double b0;
        public double b1;
        public double b2;
    }

    [ComVisible(true)]
    public enum FILTERTYPES : int
    {
        PEQ = 0,
        LOSHELV = 1,
        HISHELV = 2,
        HIPASS = 3,
        LOPASS = 4,
        ALLPASS = 5,
        NOTCH = 6,
        LOSHELVQ = 7,
        HISHELVQ = 8,
        ASYMMETRIC = 9,
        PROPORTIONAL_Q = 10,
        CONSTANT_Q = 11,
        BANDPASS = 12,
        /// <summary>
        /// Shares the value 0 with PEQ, so both names denote the same code, and converting 0 back
        /// to a name may yield either one.
        /// </summary>
        SYMMETRICAL_Q = 0,
        // Named by the EQ windows' flatten logic (Linkwitz, LORFB and switched-off bands keep their type); no copy gives their codes.
        LINKWITZ = 13,
        LORFB = 14,
        OFF = 15,
    }

    /// <summary>
    /// Pack = 2 puts one padding byte after type, so order starts at offset 2 and the four floats
    /// sit at offsets 4 to 16. With the default Ansi charset, the 41 header chars marshal as 41
    /// single bytes starting at offset 20.
    /// </summary>
    [ComVisible(true), StructLayout(LayoutKind.Sequential, Pack = 2)]
    public struct FIRHEADER
    {
        public byte type;
        public short order;
        public float fs;
        public float fhp;
        public float flp;
        public float slope;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 41)]
        public char[] header;
    }

    /// <summary>
    /// The codes run 0 to 5 and then jump to 123, 39, 255, 67 and 17, so a range check on 0 to 5
    /// covers only the first six members.
    /// </summary>
    public enum FIRTYPES : int
    {
        LOPASS = 0,
        HIPASS = 1,
        BANDPASS = 2,
        M_LOWPASS = 3,
        M_HIPASS = 4,
        M_BANDPASS = 5,
        DEF_DC = 123,
        DEV_EV = 39,
        DEF = 255,
        NEW_DIALOG = 67,
        USER = 17,
    }

    /// <summary>
    /// Same shape as EQBANK, but it always marshals exactly 31 bands inline.
    /// </summary>
    public struct GRAPHICEQBANK
    {
        public int nrofeq;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 31)]
        public EQPARAMETER[] eqs;
    }

    public enum LIMITERTYPE : int
    {
        USER = 0,
        HI = 1,
        MID = 2,
        LO = 3,
        SUB = 4,
    }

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
    /// Pack = 1 gives a 4-byte bool, a float and the 4-byte enum, 12 bytes in all. unit says how
    /// delayvalue is to be read.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct MDELAY
    {
        public bool bypass;
        public float delayvalue;
        public DELAYUNIT unit;
    }

    /// <summary>
    /// Nests the thermal limiter, the limiter and its two-band EQ in that order. Each nested record
    /// keeps its own packing.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct MDYNAMICS
    {
        public MTHERMOLIMITER thermolimiter;
        public MLIMITER limiter;
        public MLIMITEREQ limitereq;
    }

    /// <summary>
    /// bypass is an int here rather than a bool, though both take 4 bytes when marshaled by
    /// default. coeff always marshals exactly 1025 floats inline after the header.
    /// </summary>
    [ComVisible(true), StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct MFIRPARAMETER
    {
        public FIRHEADER header;
        public int bypass;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1025)]
        public float[] coeff;
    }

    /// <summary>
    /// A 4-byte bool, three floats and the enum give 20 bytes, so Pack = 4 adds no padding.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct MLIMITER
    {
        public bool bypass;
        public float threshold;
        public float release;
        public float attack;
        public LIMITERTYPE type;
    }

    [ComVisible(true), StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct MLIMITEREQ
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public EQPARAMETER[] eq;
    }

    /// <summary>
    /// Pack = 1 places the one-element float array directly after the 2-byte flags, with no gap.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct MROUTING
    {
        public short flags;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public float[] gain;
    }

    public struct MSPEAKERSETTING
    {
        public MDYNAMICS dynamics;
        public EQSETTING channeleqb;
        public XOVEREXPARAMETER xov;
        public MFIRPARAMETER firparameter;
        /// <summary>
        /// ByValTStr with SizeConst 19 reserves 19 characters including the terminator, so a longer
        /// description is cut to 18 characters when marshaled.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 19)]
        public string description;
    }

    /// <summary>
    /// The fields total 4 + 6×4 + 4×2 + 2 = 38 bytes, and Pack = 4 rounds the record up to 40.
    /// </summary>
    [ComVisible(true), StructLayout(LayoutKind.Sequential, Pack = 4)]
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

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct MXOVERFILTER
    {
        public XOVERTYPE type;
        public float freq;
    }

    /// <summary>
    /// No StructLayout is given, so default sequential layout applies. One output gets separate
    /// channel and array EQ and delay stages, plus crossover, FIR and dynamics records and a level.
    /// </summary>
    public struct OUTPUTCHANNEL
    {
        public EQSETTING channeleqb;
        public EQSETTING arrayeqb;
        public MDELAY channelmdly;
        public MDELAY arraymdly;
        public XOVEREXPARAMETER xov;
        public MFIRPARAMETER firparameter;
        public MDYNAMICS dynamics;
        public float level;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
        public byte[] configleds;
        /// <summary>
        /// A fixed 18-character buffer that includes the terminator, so at most 17 characters
        /// survive marshaling.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 18)]
        public string description;
    }

    public enum ROUTING_TYPE : int
    {
        /// <summary>
        /// AB is 128 + 64, the A and B bits together, so a value can be tested for A or B with a
        /// bitwise AND.
        /// </summary>
        AB = 192,
        A = 128,
        B = 64,
        NONE = 0,
    }

    [ComVisible(true)]
    public enum SLOPE_TYPES : int
    {
        NULL_SLOPE = 0,
        SIX_DB_SLOPE = 1,
        TWELVE_DB_SLOPE = 2,
        // A band with no slope set; the slope combo shows it as index -1 (AsymmetricEQControl.slope).
        NONE = -1,
    }

    /// <summary>
    /// With Pack = 1 the size is 16 (two 8-byte MXOVERFILTERs) + 4 + 4 + 12 (MDELAY) = 36 bytes.
    /// This is the size MiniXOverControl copies through the clipboard and passes to fnPtrCommand.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct XOVEREXPARAMETER
    {
        public XOVERPARAMETER xover;
        public float trim;
        public int inv;
        public MDELAY delay;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct XOVERPARAMETER
    {
        public MXOVERFILTER hipass;
        public MXOVERFILTER lopass;
    }

    /// <summary>
    /// The codes are not in slope order: LINKWZ_FOURTYEIGHT_DB is 26 and LINKWZ_THIRTYSIX_DB is 27,
    /// after the 48 dB entries. Comparing numeric values therefore does not compare slopes.
    /// </summary>
    public enum XOVERTYPE : int
    {
        THRU = 0,
        SIX_DB = 1,
        TWELVE_DB_Q_05 = 2,
        TWELVE_DB_Q_06 = 3,
        TWELVE_DB_Q_07 = 4,
        TWELVE_DB_Q_08 = 5,
        TWELVE_DB_Q_10 = 6,
        TWELVE_DB_Q_12 = 7,
        TWELVE_DB_Q_15 = 8,
        TWELVE_DB_Q_20 = 9,
        BESSEL_TWELVE_DB = 10,
        BUTTERWORTH_TWELVE_DB = 11,
        LINKWITZ_TWELVE_DB = 12,
        BESSEL_EIGHTEEN_DB = 13,
        BUTTERWORTH_EIGHTEEN_DB = 14,
        BESSEL_TWENTYFOUR_DB = 15,
        BUTTERWORTH_TWENTYFOUR_DB = 16,
        LINKWITZ_TWENTYFOUR_DB = 17,
        BESSEL_THIRTY_DB = 18,
        BUTTER_THIRTY_DB = 19,
        BESSEL_THIRTYSIX_DB = 20,
        BUTTER_THIRTYSIX_DB = 21,
        BESSEL_FOURTYTWO_DB = 22,
        BUTTER_FOURTYTWO_DB = 23,
        BESSEL_FOURTYEIGHT_DB = 24,
        BUTTER_FOURTYEIGHT_DB = 25,
        LINKWZ_FOURTYEIGHT_DB = 26,
        LINKWZ_THIRTYSIX_DB = 27,
    }
}
