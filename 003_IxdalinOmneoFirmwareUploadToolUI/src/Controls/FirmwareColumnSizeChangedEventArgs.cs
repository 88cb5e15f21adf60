using System.Windows.Forms;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Controls
{
	/// <summary>
	/// This class is used to implement the event for when the column size
	/// within the listview changed.
	/// </summary>
	public class FirmwareColumnSizeChangedEventArgs : ColumnWidthChangedEventArgs
	{
		/// <summary>
		/// Set once by the constructor; the base class only carries the column index, so the width
		/// travels separately here.
		/// </summary>
		private int m_size;

		/// <summary>
		/// The property used to get the size of the new column.
		/// </summary>
		public int Size {
			get {
				return m_size;
			}
		}

		/// <summary>
		/// The constructor for the FirmwareColumnSizeChangedEventArgs.
		/// </summary>
		/// <param name="index">The index of the column that was resized.</param>
		/// <param name="size">The size of the column.</param>
		public FirmwareColumnSizeChangedEventArgs(int index, int size)
			: base(index)
		{
			// The size is stored as given, with no check for zero or negative widths.
			m_size = size;
		}
	}
}
