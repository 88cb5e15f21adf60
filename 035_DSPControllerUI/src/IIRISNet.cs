/*
 * Defines the bit masks, code enums and fixed-layout structs that carry device state, channel
 * settings, configuration and requests to and from native memory, plus two small interfaces. The
 * structs use sequential layout, explicit Pack values and MarshalAs sizes, so marshalling produces
 * a byte image of exact size. Changing a field's order, a SizeConst or a Pack value moves every
 * later offset. Several enums hold bit masks or bit indexes rather than plain sequential codes.
 */
using System;

namespace DSPControllerUI
{
	/// <summary>
	/// 32 and 64 occupy bits 5 and 6, the same bits that DSB.dcms_mode masks (96), so a DSB word
	/// ANDed with that mask gives a dcms_mode value directly.
	/// </summary>
	[Flags]
	public enum dcms_mode : int {
		off  = 0,
		master = (1 << 6),
		slave  = (1 << 5)
	}

	/// <summary>
	/// Only bits 0 and 1 are used, matching the DSB.testgenmode mask of 3; sine is the case where
	/// both bits are clear.
	/// </summary>
	[Flags]
	public enum testgen : int {
		sine = 0,
		white = (1 << 0),
		pink = (1 << 1)
	}

	/// <summary>
	/// ByValTStr stores the string inline in a 256-character buffer; the marshaller keeps one slot
	/// for the terminator, so at most 255 characters survive.
	/// </summary>
	public struct CharBuffer
	{
		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst=256)]
		public string s;
	}

	/// <summary>
	/// Bit layout of a 16-bit word; dcms_id is 0xFFFF ^ 0x00FF = 0xFF00, the high byte. For
	/// example, 0x0345 gives id 3, testgenmode 1 (white), audio_input set and dcms bits 0x40
	/// (master).
	/// </summary>
	[Flags]
	public enum DSB : ushort {
		testgenmode = ((1 << 0) + (1 << 1)),
		audio_input = (1 << 2),
		analog_damp = (1 << 3),
		editmode = (1 << 4),
		dcms_mode = ((1 << 5) + (1 << 6)),
		dcms_rx_mask = (1 << 7),
		dcms_id = (((1 << 16) - 1) ^ ((1 << 8) - 1))
	}

	/// <summary>
	/// Values are implicit from 0 to 19, so inserting or reordering a member renumbers every later
	/// one.
	/// </summary>
	public enum DATATYPE : int {
		MASTEREQ = 0,
		CHANNELEQ,
		LINEARRAYEQ,
		LINEARRAYDELAY,
		GRAPHICEQ,
		MASTERDELAY,
		CHANNELDELAY,
		MXOVER,
		MDYNAMICS,
		FIRHEADER,
		FIRDATA,
		MREQUEST,
		MROUTING,
		GRAPHICEQ_QUAL,
		GRAPHICEQ_TYPE,
		GRAPHICEQ_BYPASS,
		GRAPHICEQ_GAIN,
		SPEAKER,
		PEAKLIMITER,
		THERMOLIMITER
	}

	/// <summary>
	/// With the default ANSI charset, name takes 30 bytes and bits 2, so the floats start at offset
	/// 32 and the struct marshals to 44 bytes.
	/// </summary>
	[System.Runtime.InteropServices.StructLayoutAttribute(System.Runtime.InteropServices.LayoutKind.Sequential, Pack=4)]
	public struct INPUTCHANSETTING
	{
		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst=30)]
		public string name;

		[System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst=2)]
		public byte[] bits;

		public float pilot_threshold;

		public float testgen_level;

		public float audio_gain;
	}

	/// <summary>
	/// The same 32-byte header as the input struct plus two floats gives 40 bytes.
	/// </summary>
	[System.Runtime.InteropServices.StructLayoutAttribute(System.Runtime.InteropServices.LayoutKind.Sequential, Pack=4)]
	public struct OUTPUTCHANSETTING
	{
		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst=30)]
		public string name;

		[System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst=2)]
		public byte[] bits;

		public float pilot_level;

		public float amp_gain;
	}

	/// <summary>
	/// name ends at offset 34, so two padding bytes come before airtemperature; bits ends at 46 and
	/// ic starts at 48. Arrays assigned before marshalling must have exactly 2 and 6 elements.
	/// </summary>
	[System.Runtime.InteropServices.StructLayoutAttribute(System.Runtime.InteropServices.LayoutKind.Sequential, Pack=4)]
	public struct DEVICESETTING
	{
		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I2)]
		 public short version;
		
		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I2)]
		 public short size;
		
		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst=30)]
		public string name;

		public float airtemperature;
		public float testgen_freq;

		[System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst=2)]
		public byte[] bits;
		
		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst=2)]
		public INPUTCHANSETTING[] ic;
		
		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst=6)]
		public OUTPUTCHANSETTING[] oc;
	}

	/// <summary>
	/// These are bit positions, not masks: AES = 5 means the mask 1 &lt;&lt; 5 = 0x20.
	/// </summary>
	enum DEVICESETTING_BIT : int {
		AES = 5,
		PAD = 4
	}

	/// <summary>
	/// Sequential codes from 0; member order fixes each value.
	/// </summary>
	public enum PARAMETER : int
	{
		REVISION = 0,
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
		DESCRIPTION,
		AMPLIFIER,
		AMPLIFIERGAIN,
		FIR
	}

	/// <summary>
	/// mac and ip end at offset 158, so two padding bytes precede aessamplerate; ip is twelve
	/// bytes, written as 4 * 3.
	/// </summary>
	[System.Runtime.InteropServices.StructLayoutAttribute(System.Runtime.InteropServices.LayoutKind.Sequential, Pack=4)]
	public struct MCONFIGURATION
	{
		public int uptime;
		
		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst=128)]
		public string revision;
		
		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst=8)]
		public string devicetype;
		
		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst=6)]
		public byte[] mac;
		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst=(4 * 3))]
		public byte[] ip;
		
		public float aessamplerate;
		
		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst=2)]
		public byte[] bits;

		/// <summary>
		/// gpi ends on an odd offset, so one padding byte aligns the short array that follows.
		/// </summary>
		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst=1)]
		public byte[] gpi;
		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst=5)]
		public short[] gpiconfig;
	}

	/// <summary>
	/// Bit positions, not masks: ADCLIP = 7 corresponds to 0x80.
	/// </summary>
	enum CONFIGURATION_BIT : int {
		ADCLIP = 7,
		AESLOCK = 5,
		AESERROR = 6
	}

	[System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack = 2)]
	public struct MSUPERVISION
	{
		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst = 2)]
		public byte[] bits;
	}

	/// <summary>
	/// f, fcfg and ftitle each have 60 entries, while u, ucfg and utitle each have 30.
	/// </summary>
	[System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack = 4)]
	public struct MFINGERPRINT
	{
		public int requestfp;
		public int readfp;
		public int localfp;
		public int audible;

		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst = 60)]
		public int[] f;

		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst = 30)]
		public int[] u;

		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst = 60)]
		public byte[] fcfg;
		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst = 30)]
		public byte[] ucfg;

		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst = 60)]
		public PRESETTITLE[] ftitle;

		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst = 30)]
		public PRESETTITLE[] utitle;
	}

	/// <summary>
	/// Explicit, non-contiguous codes; an int cast to this type that matches none of them is still
	/// stored as an unnamed value.
	/// </summary>
	public enum MDATATYPE : int {
		TYPE_INT = 5,
		TYPE_FLOAT = 9,
		TYPE_STRING = 11,
		TYPE_FIR = 42,
		TYPE_MEMORY = 43
	}

	/// <summary>
	/// DONE is 0, so a default MREQUEST starts with request set to DONE.
	/// </summary>
	public enum REQUESTTYPE {
		DONE,
		READ,
		WRITE,
		UNKNOWN,
		FUNCTION
	}

	/// <summary>
	/// Pack = 2 keeps the IntPtr fields at offset 12 without padding; their width follows the
	/// process (4 or 8 bytes), so the total size differs between 32-bit and 64-bit runs.
	/// </summary>
	[System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack=2)]
	public struct MREQUEST
	{
		public REQUESTTYPE request;
		
		public int idc;
		
		public MDATATYPE type;

		public System.IntPtr wParam;
		
		public System.IntPtr lParam;
		
		/// <summary>
		/// LPStr marshals each string as a pointer to a null-terminated ANSI copy, not as inline
		/// characters.
		/// </summary>
		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)]
		public string pszKeyword;
		
		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)]
		public string pszBoard;
	}

	[System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack=2)]
	public struct PRESETTITLE
	{
		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst=30)]
		public string s;
	}

	public interface IIRISNet
	{
		void SetBrand(string o);
		System.IntPtr SetWindowSize(int hwnd);
		System.IntPtr SetDialog(long dialog);
		System.IntPtr SetHostinfo(long hostinfo, string o);

		int OnTimer(int wParam, int lParam);
	}

	public interface ITierInfo
	{
		int Value();
	}

	/// <summary>
	/// Each array of 32 bytes holds 256 one-bit entries.
	/// </summary>
	[System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack=4)]
	public struct MLOCKHIDEBITS
	{
		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst=32)]
		public byte[] lockbits;
		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst=32)]
		public byte[] hidebits;
	}

}
