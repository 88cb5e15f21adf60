/*
 * Plain data holder for a drag, with public fields and no methods.
 */
using System.Windows.Controls;

namespace RCM28RemoteAmpsUINET
{
	public class DragOperation
	{
		public int mouseover;

		public int chan;

		public int tag;

		public double Y;

		public double X;

		public double value;
	}
}
