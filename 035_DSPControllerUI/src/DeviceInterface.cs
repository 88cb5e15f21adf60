/*
 * Forwards requests to a native library of device-control functions, keyed by a 64-bit handle, a
 * request type, a data or parameter selector, and two integer arguments. Each public DeviceMessage
 * overload first checks the handle and only then calls the matching native entry point, so the
 * native side is never reached with a handle of zero. The type of the last argument picks the
 * overload and thus how the value or structure is marshalled to and from native memory. A separate
 * BIT helper reads and sets single bits in a byte array, most significant bit first.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;

namespace DSPControllerUI
{
    /// <summary>
    /// Holds only static members, so callers use DeviceMessage directly with a handle they keep
    /// themselves; the class holds no state between calls.
    /// </summary>
    public class DeviceInterface
    {
        /// <summary>
        /// Every entry point named DX46Message shares one native symbol, and the overloads differ
        /// only in how the sixth argument is marshalled: by value for Int64, or as a pointer for
        /// each ref type, so the native side can both read and fill it.
        /// </summary>
        [DllImport("DeviceLibrary")]
        private static extern int DX46Message(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int eq, Int64 param);
        [DllImport("DeviceLibrary")]
        private static extern int DX46Message(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int eq, ref MREQUEST mr);
        [DllImport("DeviceLibrary")]
        private static extern int DX46Message(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int idx, ref int i);
        [DllImport("DeviceLibrary")]
        private static extern int DX46Message(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int idx, ref float f);
        [DllImport("DeviceLibrary")]
        private static extern int DX46Message(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int idx, ref byte f);
        [DllImport("DeviceLibrary")]
        private static extern int DX46Message(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int idx, ref bool f);
        [DllImport("DeviceLibrary")]
        private static extern int DX46Message(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int eq, ref DSP.EQPARAMETER ueq);
        [DllImport("DeviceLibrary")]
        private static extern int DX46Message(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int idx, ref DSP.MGRAPHICSEQ ge);
        [DllImport("DeviceLibrary")]
        private static extern int DX46Message(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int delay, ref DSP.MDELAY udelay);
        [DllImport("DeviceLibrary")]
        private static extern int DX46Message(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int nc, ref DSP.XOVEREXPARAMETER uxover);
        [DllImport("DeviceLibrary")]
        private static extern int DX46Message(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int nc, ref DSP.MDYNAMICS udynamics);
        [DllImport("DeviceLibrary")]
        private static extern int DX46Message(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int nc, ref DSP.FIRHEADER ufirhdr);
        [DllImport("DeviceLibrary")]
        private static extern int DX46Message(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int nc, ref DSP.MROUTING urouting);
        [DllImport("DeviceLibrary")]
        private static extern int DX46Message(Int64 h, REQUESTTYPE rt, ref MREQUEST mr);
        /// <summary>
        /// The DX46ParameterMessage family takes a PARAMETER selector in place of a DATATYPE, which
        /// keeps the two families apart at compile time even where the last argument has the same
        /// type, such as ref int or ref float.
        /// </summary>
        [DllImport("DeviceLibrary")]
        private static extern int DX46ParameterMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, ref MLOCKHIDEBITS lh);
        [DllImport("DeviceLibrary")]
        private static extern int DX46ParameterMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, ref DSP.FIRPARAMETER lh);
        [DllImport("DeviceLibrary")]
        private static extern int DX46ParameterMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, ref int i);
        [DllImport("DeviceLibrary")]
        private static extern int DX46ParameterMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, ref float f);
        /// <summary>
        /// A StringBuilder passed without ref is marshalled as a writable character buffer, so its
        /// capacity bounds how much text the native call can return.
        /// </summary>
        [DllImport("DeviceLibrary")]
        private static extern int DX46ParameterMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, StringBuilder sb);
        [DllImport("DeviceLibrary")]
        private static extern int DX46ParameterMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, ref CharBuffer ch);
        [DllImport("DeviceLibrary")]
        private static extern int DX46ParameterMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, ref INPUTCHANSETTING s);
        [DllImport("DeviceLibrary")]
        private static extern int DX46ParameterMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, ref OUTPUTCHANSETTING s);
        [DllImport("DeviceLibrary")]
        private static extern int DX46ParameterMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, ref DEVICESETTING s);
        [DllImport("DeviceLibrary")]
        private static extern int DX46ParameterMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, ref MCONFIGURATION s);
        [DllImport("DeviceLibrary")]
        private static extern int DX46ParameterMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, ref MSUPERVISION s);
        [DllImport("DeviceLibrary")]
        private static extern int DX46ParameterMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, ref MFINGERPRINT s);
        /// <summary>
        /// Passes param by value, so nothing the native call does can flow back through it; the
        /// result comes back only through the returned int.
        /// </summary>
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int idx, Int64 param)
        {
            // A zero handle short-circuits to a result of 0 without loading or calling the native
            // library, so code with no open device can still call this safely; every other
            // overload repeats this same guard.
            if (h == 0) return 0;
            return DX46Message(h, rt, dt, c, idx, param);
        }
        /// <summary>
        /// Because i is passed by ref, the native call can overwrite it, so the same overload
        /// serves both sending and reading a value depending on rt.
        /// </summary>
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int idx, ref int i)
        {
            if (h == 0) return 0;
            return DX46Message(h, rt, dt, c, idx, ref i);
        }
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int idx, ref float f)
        {
            if (h == 0) return 0;
            return DX46Message(h, rt, dt, c, idx, ref f);
        }
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int idx, ref byte b)
        {
            if (h == 0) return 0;
            return DX46Message(h, rt, dt, c, idx, ref b);
        }
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int idx, ref bool b)
        {
            if (h == 0) return 0;
            return DX46Message(h, rt, dt, c, idx, ref b);
        }
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int idx, ref DSP.EQPARAMETER ueq)
        {
            if (h == 0) return 0;
            return DX46Message(h, rt, dt, c, idx, ref ueq);
        }
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int idx, ref DSP.MGRAPHICSEQ ge)
        {
            if (h == 0) return 0;
            return DX46Message(h, rt, dt, c, idx, ref ge);
        }
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int idx, ref DSP.MDELAY udelay)
        {
            if (h == 0) return 0;
            return DX46Message(h, rt, dt, c, idx, ref udelay);
        }
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int idx, ref DSP.XOVEREXPARAMETER uxover)
        {
            if (h == 0) return 0;
            return DX46Message(h, rt, dt, c, idx, ref uxover);
        }
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int idx, ref DSP.MDYNAMICS udynamics)
        {
            if (h == 0) return 0;
            return DX46Message(h, rt, dt, c, idx, ref udynamics);
        }
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int idx, ref DSP.FIRHEADER ufirhdr)
        {
            if (h == 0) return 0;
            return DX46Message(h, rt, dt, c, idx, ref ufirhdr);
        }
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int idx, ref DSP.MROUTING urouting)
        {
            if (h == 0) return 0;
            return DX46Message(h, rt, dt, c, idx, ref urouting);
        }
        /// <summary>
        /// The MREQUEST structure goes through the DATATYPE family here, with idx as the fifth
        /// argument.
        /// </summary>
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, DATATYPE dt, int c, int idx, ref MREQUEST mr)
        {
            if (h == 0) return 0;
            return DX46Message(h, rt, dt, c, idx, ref mr);
        }
        /// <summary>
        /// The overloads from here on take a PARAMETER selector and route to DX46ParameterMessage;
        /// otherwise they keep the same zero-handle guard and argument order.
        /// </summary>
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, ref int i)
        {
            if (h == 0) return 0;
            return DX46ParameterMessage(h, rt, dt, c, idx, ref i);
        }
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, ref float f)
        {
            if (h == 0) return 0;
            return DX46ParameterMessage(h, rt, dt, c, idx, ref f);
        }
        /// <summary>
        /// The caller must size the StringBuilder before calling, because the native side writes
        /// into the buffer it already has.
        /// </summary>
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, StringBuilder s)
        {
            if (h == 0) return 0;
            return DX46ParameterMessage(h, rt, dt, c, idx, s);
        }
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, ref INPUTCHANSETTING s)
        {
            if (h == 0) return 0;
            return DX46ParameterMessage(h, rt, dt, c, idx, ref s);
        }
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, ref OUTPUTCHANSETTING s)
        {
            if (h == 0) return 0;
            return DX46ParameterMessage(h, rt, dt, c, idx, ref s);
        }
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, ref MLOCKHIDEBITS lh)
        {
            if (h == 0) return 0;
            return DX46ParameterMessage(h, rt, dt, c, idx, ref lh);
        }
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, ref DEVICESETTING s)
        {
            if (h == 0) return 0;
            return DX46ParameterMessage(h, rt, dt, c, idx, ref s);
        }
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, ref CharBuffer b)
        {
            if (h == 0) return 0;
            return DX46ParameterMessage(h, rt, dt, c, idx, ref b);
        }
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, ref MCONFIGURATION cf)
        {
            if (h == 0) return 0;
            return DX46ParameterMessage(h, rt, dt, c, idx, ref cf);
        }
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, ref MSUPERVISION s)
        {
            if (h == 0) return 0;
            return DX46ParameterMessage(h, rt, dt, c, idx, ref s);
        }
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, ref MFINGERPRINT f)
        {
            if (h == 0) return 0;
            return DX46ParameterMessage(h, rt, dt, c, idx, ref f);
        }
        /// <summary>
        /// Unlike the other DSP structures, FIRPARAMETER goes through the parameter family, while
        /// FIRHEADER goes through DX46Message.
        /// </summary>
        public static int DeviceMessage(Int64 h, REQUESTTYPE rt, PARAMETER dt, int c, int idx, ref DSP.FIRPARAMETER f)
        {
            if (h == 0) return 0;
            return DX46ParameterMessage(h, rt, dt, c, idx, ref f);
        }
    }

	/// <summary>
	/// Treats a byte array as a bit field in which bit index 0 is the most significant bit of byte
	/// 0, index 8 is the most significant bit of byte 1, and so on.
	/// </summary>
	class BIT
	{
		/// <summary>
		/// Maps a bit position within a byte (0 to 7) to its mask, counting from the high bit down.
		/// </summary>
		static byte[] bitmasktable = new byte[8] { 0x80, 0x40, 0x20, 0x10, 8, 4, 2, 1 };
		/// <summary>
		/// Returns false for a null array; for any other array, idx must lie within eight times its
		/// length, or the indexing throws.
		/// </summary>
		public static bool getonebit(ref byte[] bf, int idx)
		{
			if (bf == null) return false;
			// Dividing by eight through the shift picks the byte: idx 10 gives byte 1.
			int ii = idx >> 3;
			// The low three bits of idx pick the mask; for idx 10 that is 10 & 7 = 2, so the mask
			// is 0x20, and the result is true only if that bit of bf[1] is set.
			return ((bf[ii] & bitmasktable[idx & 7]) != 0);
		}

		/// <summary>
		/// Changes only the addressed bit and leaves the other seven bits of that byte untouched;
		/// idx maps to a byte and mask exactly as in getonebit.
		/// </summary>
		public static void setonebit(ref byte[] bf, int idx, bool set)
		{
			// Setting ORs the mask in; clearing ANDs with its complement, cast back to byte
			// because ~ on a byte yields an int. For idx 10 with set false, bf[1] is ANDed with
			// 0xDF.
			if (set)
			    bf[idx>>3] |= bitmasktable[idx & 7];
			else
				bf[idx>>3] &= (byte)~bitmasktable[idx&7];
		}
	}
}
