using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Controls;

namespace SolreNor
{
/// <summary>
/// Drag&amp;Drop
/// </summary>
public class DragOperation
{
	/// <summary>
	/// Holds the state of one drag gesture on a panel. The fields are set and read by the panels
	/// that handle the mouse.
	/// </summary>
	public int mouseover;
	public int chan;
	public int tag;
	public double Y;
	public double X;
	public double value;

	///<summary>
	///Konstruktor
	///</summary>
	public DragOperation() {}
}
} //End of namespace
