/*
 * Holds two one-element flag arrays, both true, and a range of 7.
 */
namespace DSPControllerUI
	{
	public class UI
		{
		public bool[] showmeas = new bool[]{true};
		public bool[] showref = new bool[] { true };
		public uint range = 7;
		}
	}
