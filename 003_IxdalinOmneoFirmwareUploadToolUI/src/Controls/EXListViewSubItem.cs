using System.Windows.Forms;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Controls
{
	/// <summary>
	/// The class represents generic subitems for the listview.
	/// Each subitem stores normal text.
	/// </summary>
	public class EXListViewSubItem : ListViewItem.ListViewSubItem
	{
		/// <summary>
		/// The constructor for the class. It stores the given text in the subitem.
		/// </summary>
		/// <param name="text">Indicates what text the subitem will start with.</param>
		public EXListViewSubItem(string text)
		{
			// The text is set in the constructor body, after the base constructor has run.
			Text = text;
		}
	}
}
