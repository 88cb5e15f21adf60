//
//  DSP Controller UI Net assembly.
//

using System;
using System.Windows;
using System.Runtime;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using QuasaRel;

namespace DSPControllerUI
{
    // Change to Pack=4 for 32-bit applications
    [ComVisible(true)]
    [StructLayout(LayoutKind.Sequential, Pack=1)]
    public struct SWEEPPARAMETER {
        /// <summary>
        /// Pack=1 removes padding, so this struct's size and field offsets must match the native
        /// layout exactly; changing field order or type breaks interop.
        /// </summary>
        public float  sweepstart;                   // Sweep start frequency (Hz)
        public float  sweepstop;                    // Sweep stop frequency (Hz)
        public int    i;            // Active index
        public int    steps;        // Number of steps (100 max)
        public float  level;        // Signal level (dBV)
        public float  freq;         // Signal frequency (Hz)
        public float  q;            // Signal Q-factor (1/sqrt(2)=flat)
        public float  settletime;   // Inter-step settle time (milliseconds)
        /// <summary>
        /// The two trailing bytes end the struct with no padding under Pack=1, so its size is not a
        /// multiple of four.
        /// </summary>
        public byte solo_pre_bits;  // Measurement in solo or parallel mode
        public byte id;             // Module ID

    }


    /// <summary>
    /// The values are 0, 1 and 2, so sine is zero and cannot be tested as a flag bit.
    /// </summary>
    [Flags]
    public enum testgen { sine, white, pink };
    [Flags]
    public enum dcms_mode { off=0, slave=32, master=64 };

    // ---------------------------------------------------------------------

    [ComVisible(true)]
    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct SWEEPRESULTVALUES {
        /// <summary>
        /// Pack=4 here while the nested SWEEPPARAMETER uses Pack=1, so the nested struct keeps its
        /// unpadded size inside this one.
        /// </summary>
        public int       result;                                // Status (0=Failed)
        public SWEEPPARAMETER sweepreq;                         // Original meas request
        /// <summary>
        /// The array must hold exactly 150 elements when marshalled; a null or shorter array fails
        /// or is padded by the marshaller.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=150)] public MUI[] measpts;   // Recorded results
        public SWEEPPARAMETER refsweepreq;                      // Original meas request
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=150)] public MUI[] refmeaspts;   // Recorded results
    }

    // ---------------------------------------------------------------------

    [StructLayout(LayoutKind.Explicit)]
    internal struct SingleInt32Union {
        /// <summary>
        /// Both fields share offset 0, so writing one reinterprets the same four bytes as the other
        /// type.
        /// </summary>
        [FieldOffset(0)] public Single  fval;
        [FieldOffset(0)] public Int32   ival;
    }

    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct THRM_HR_TRS {
        // Named as in 011 MTHRM_HR_TRS (lo, hys), the names the 025 supervision view reads.
        public float lo;
        public float hys;
    }

    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct TXJOB {
        public int id;
        /// <summary>
        /// The name suggests several sub-fields packed into one int; decode it by the bit layout
        /// the host uses.
        /// </summary>
        public int time10_fcnt6_inv;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=64)] public byte[] prm; // Message parameters
    }
}
