using System.Windows.Forms;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Controls
{
	/// <summary>
	/// The class represents subitems that contain a control.
	/// </summary>
	public class EXControlListViewSubItem : EXListViewSubItem
	{
		/// <summary>
		/// Assigned by the owner; EXListView clears this and disposes the control when the row is
		/// removed.
		/// </summary>
		private Control m_control;

		/// <summary>
		/// The control that will be placed on the item.
		/// </summary>
		public Control MyControl {
			get {
				return m_control;
			}
			set {
				m_control = value;
			}
		}

		/// <summary>
		/// A constructor for the class. An empty string is given to the constructor
		/// of <see cref="EXListViewSubItem"/>.
		/// </summary>
		public EXControlListViewSubItem() : base(string.Empty)
		{
		}
	}
}
