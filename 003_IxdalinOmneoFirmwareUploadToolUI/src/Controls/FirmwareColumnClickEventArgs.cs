using System.Windows.Forms;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Controls
{
	/// <summary>
	/// This class is used in the event for sorting within the listview.
	/// </summary>
	public class FirmwareColumnClickEventArgs : ColumnClickEventArgs
	{
		/// <summary>
		/// Holds the order passed at construction; it is read-only afterwards, so a new instance is
		/// needed for each column click.
		/// </summary>
		private SortOrder m_order;

		/// <summary>
		/// A property used to indicate if the user is clicking on a column
		/// for the first time. It is used in the event for the sorting
		/// within the listview.
		/// </summary>
		public SortOrder Order {
			get {
				return m_order;
			}
		}

		/// <summary>
		/// The constructor for the FirmwareColumnClickEventArgs.
		/// </summary>
		/// <param name="columnIndex">The column the user clicked on.</param>
		/// <param name="order">The order the column is displayed in.</param>
		public FirmwareColumnClickEventArgs(int columnIndex, SortOrder order)
			: base(columnIndex)
		{
			// No validation is done, so any SortOrder value, including None, passes through
			// unchanged.
			m_order = order;
		}
	}
}
