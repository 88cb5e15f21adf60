/*
 * Reinterprets four bytes as a float or an int, and groups a count with ten fixed DSP.EQPARAMETER
 * slots.
 */
namespace DSPControllerUI
{
	/// <summary>
	/// Setting fval to 1.0f reads back ival as 0x3F800000.
	/// </summary>
	[System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit)]
	struct SingleInt32Union
	{
		[System.Runtime.InteropServices.FieldOffsetAttribute(0)]
		public float fval;
		[System.Runtime.InteropServices.FieldOffsetAttribute(0)]
		public int ival;
	}

	struct LINEARRAYEQBANK
	{
		public int nrofeq;
		[System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst=10)]
		public DSP.EQPARAMETER[] eqs;
	}
}
