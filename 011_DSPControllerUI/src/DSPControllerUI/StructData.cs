/*
 * Declares fixed-size byte-array and counter records for channel flags, amplifier LED states and
 * amplifier state counts, laid out with Pack = 4 for marshaling.
 */
using System.Runtime.InteropServices;

namespace DSPControllerUI
{
	#region STATIC_DATA_STRUCTURE
    /// <summary>
    /// Each array marshals as exactly 8 inline bytes, so the record is 16 bytes.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
	public struct CHANNELFLAGS
	{
	    [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
		public byte[] oc;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
		public byte[] ic;
	}
    [ComVisible(true), StructLayout(LayoutKind.Sequential, Pack = 4)]
	public struct AMP_OUTLED
	{
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=  1)]
	    public byte[] _0dB_10db_20db_30db_protect_mute;
	}
    [ComVisible(true), StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct AMP_DEVLED
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public byte[] brdgd_mono_0dB_35db_32db_stdby_power_irisnet_log;
    }
    /// <summary>
    /// Three uints and three ushorts total 18 bytes, and Pack = 4 pads the record to 20.
    /// </summary>
    [ComVisible(true), StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct AMP_STATECOUNTS
    {
        public uint time;
        public uint power_on;
        public uint amp_on;
        public ushort protect;
        public ushort ampfail;
        public ushort mainsfail;
    }

	#endregion
}
