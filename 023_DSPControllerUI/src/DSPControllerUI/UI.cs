namespace DSPControllerUI
	{
	/// <summary>
	/// SolreNor's copy of the 011 UI settings (UI.cs), with the eight test generator values that
	/// Main saves and loads as "genvalue".
	/// </summary>
	public class UI
		{
		public bool[] showmeas = new bool[]{true};
		public bool[] showref = new bool[] { true };
		public uint range = 7;
		public int[] genvalue = new int[8];
		}
	}
