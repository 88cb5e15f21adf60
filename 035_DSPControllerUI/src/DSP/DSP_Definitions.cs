/*
 * Declares an EQ band record, its filter-type and slope codes, and a set of five double
 * coefficients in namespace DSP. Pack = 1 on EQPARAMETER makes its marshaled fields follow one
 * another with no padding.
 */
using System.Runtime.InteropServices;

namespace DSP
{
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
        NOTCH
    }

    public enum SLOPE_TYPES
    {
        NULL_SLOPE,
        SIX_DB_SLOPE,
        TWELVE_DB_SLOPE
    }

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

    public struct FILTERCOEFF
    {
        public double a1;
        public double a2;
        public double b0;
        public double b1;
        public double b2;
    }
}
