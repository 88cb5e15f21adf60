/*
 * Declares the filter type choices and byte-packed structs that pair a hipass and a lopass filter
 * setting, with an extended form that adds a trim value, an inversion flag and a delay.
 */
namespace DSP
{
	/// <summary>
	/// Values count up from THRU = 0, so a zero-initialised field of this type reads as THRU.
	/// </summary>
	public enum XOVERTYPE {
		THRU = 0,
		SIX_DB,
		TWELVE_DB_Q_05,
		TWELVE_DB_Q_06,
		TWELVE_DB_Q_07,
		TWELVE_DB_Q_08,
		TWELVE_DB_Q_10,
		TWELVE_DB_Q_12,
		TWELVE_DB_Q_15,
		TWELVE_DB_Q_20,
		BESSEL_TWELVE_DB,
		BUTTERWORTH_TWELVE_DB,
		LINKWITZ_TWELVE_DB,
		BESSEL_EIGHTEEN_DB,
		BUTTERWORTH_EIGHTEEN_DB,
		BESSEL_TWENTYFOUR_DB,
		BUTTERWORTH_TWENTYFOUR_DB,
		LINKWITZ_TWENTYFOUR_DB,
	}

	[System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack=1)]
	public struct XOVERPARAMETER
	{
		public MXOVERFILTER hipass;
		public MXOVERFILTER lopass;
	}

	[System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack=1)]
	public struct XOVEREXPARAMETER
	{
		public XOVERPARAMETER xover;
		public float trim;
		public int inv; // 0: non-inv, 1: inv
		public MDELAY delay;
	}
}
