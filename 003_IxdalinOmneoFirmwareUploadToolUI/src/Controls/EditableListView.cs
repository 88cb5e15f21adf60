using System;
using System.Drawing;
using System.Windows.Forms;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Controls
{
	/// <summary>
	/// This class is used to allow the user to edit the filename of the file they would like to flash.
	/// The user can click on the subitem of a selected file and a textbox will appear allowing them to modify the text.
	/// </summary>
	public class EditableListView : ListView
	{
		private const int INVALIDSELECTION = -1;
		private const int WM_HSCROLL = 0x0114;
		private const int WM_VSCROLL = 0x0115;
		private const int KEYENTER = '\r';
		private const int KEYESC = 27;
		/// <summary>
		/// Only clicks in column 1 open the edit box; every other column is read-only.
		/// </summary>
		private const int EDITABLECOLUMNINDEX = 1;
		private int m_selectedSubitemIndex = INVALIDSELECTION;

		private TextBox m_editBox;
		private ListViewItem m_editedItem;
		private string m_subItemText;

		/// <summary>
		/// The constructor for <see cref="EditableListView"/>.
		/// <para>Creates a textbox that will be used to modify the filename of the shown item, sets the font to that of the listview,
		/// makes the background of the edit box slightly yellow, and initially hides the textbox.</para>
		/// </summary>
		public EditableListView()
		{
			// The single edit box is created once and reused, being moved and resized over
			// whichever row is being edited.
			m_editBox = new TextBox();
			m_editBox.Size = new Size(0, 0);
			m_editBox.Location = new Point(0, 0);
			Controls.Add(m_editBox);
			m_editBox.KeyPress += OnEditboxKeyPressed;
			m_editBox.LostFocus += OnEditboxFocusLost;
			// The font is copied at construction, so a later change to the list's Font does not
			// reach the edit box.
			m_editBox.Font = Font;
			m_editBox.BackColor = Color.LightYellow;
			m_editBox.BorderStyle = BorderStyle.Fixed3D;
			m_editBox.Hide();
			m_editBox.Text = string.Empty;
		}

		/// <summary>
		/// Overriden so that if any of the columns are resized the <see cref="EditableListView"/>
		/// does not remain in edit mode.
		/// </summary>
		/// <param name="e">The column has been resized.</param>
		protected override void OnColumnWidthChanging(ColumnWidthChangingEventArgs e)
		{
			// Committing before the resize stops the edit box from staying at its old width and
			// position over a moved column.
			EndEdit();
			base.OnColumnWidthChanging(e);
		}

		/// <summary>
		/// When the mouse is pressed within <see cref="EditableListView"/> this method is run.
		/// <para>The item that the mouse is within is gotten using the passed <see cref="MouseEventArgs"/>. The <see cref="EditableListView"/>
		/// figures out what column the mouse is within and then finds out if the mouse is within the second column of the item.
		/// If the mouse is within the second column of the item then the text within the second
		/// column is retrived and the textbox used is updated to allow editing of the filename.</para>
		/// </summary>
		/// <param name="e">The mouse is pressed within the <see cref="EditableListView"/>.</param>
		protected override void OnMouseDown(MouseEventArgs e)
		{
			if(e != null)
			{
			// Reset first so that a click outside any column or item leaves no stale edit target
			// for EndEdit.
			m_selectedSubitemIndex = INVALIDSELECTION;
			// Hit testing uses x = 10 rather than e.X so the row is found from the height of the
			// click alone, whichever column was hit.
			m_editedItem = GetItemAt(10, e.Y);

			if(m_editedItem != null)
				{
					//Figure out what subitem was clicked.
					int mousePosition = e.X;
					// Walks the column edges from left to right. For widths 100 and 150, a click
					// at x = 120 falls in (100, 250), giving index 1.
					int columnLeft = m_editedItem.Bounds.Left;
					int columnRight = columnLeft + Columns[0].Width;
					for(var index = 0; index < Columns.Count; ++index)
					{
						// The bounds are strict, so a click exactly on a column border selects no
						// column and opens no edit.
						if(mousePosition > columnLeft && mousePosition < columnRight)
						{
							//we found the column that was clicked.
							m_selectedSubitemIndex = index;
							break;
						}
						else
						{
							columnLeft = columnRight;
							if(index < Columns.Count - 1)
							{
								columnRight += Columns[index + 1].Width;
							}
						}
					}

					//Only the second column is editable.
					if(m_selectedSubitemIndex == EDITABLECOLUMNINDEX)
					{
						m_subItemText = m_editedItem.SubItems[m_selectedSubitemIndex].Text;
						// The box spans the column's width and the row's height, so it covers the
						// clicked cell exactly.
						m_editBox.Size = new Size(columnRight - columnLeft, m_editedItem.Bounds.Bottom - m_editedItem.Bounds.Top);
						m_editBox.Location = new Point(columnLeft, m_editedItem.Bounds.Y);
						m_editBox.Show();
						// Text is set after Show and before SelectAll, so the whole current name
						// is selected when focus arrives.
						m_editBox.Text = m_subItemText;
						m_editBox.SelectAll();
						m_editBox.Focus();
					}
					else
					{
						m_editedItem = null;
					}
				}
			}
			// The base handler runs after the edit box has been placed, so normal selection still
			// happens on every click.
			base.OnMouseDown(e);
		}

		/// <summary>
		/// Used to stop editing when scrolling is done.
		/// </summary>
		/// <param name="m"></param>
		protected override void WndProc(ref Message m)
		{
			// Scrolling would leave the edit box floating over the wrong row, so the edit is
			// committed first.
			if((WM_HSCROLL == m.Msg) || (WM_VSCROLL == m.Msg))
			{
				EndEdit();
			}
			base.WndProc(ref m);
		}

		/// <summary>
		/// Used to detect if the enter key or the escape key have been pressed and alters
		/// the operation of <see cref="EditableListView"/> accordingly.
		/// </summary>
		/// <param name="sender">The object used for the call back.</param>
		/// <param name="e">Details about the key pressed.</param>
		private void OnEditboxKeyPressed(object sender, KeyPressEventArgs e)
		{
			if(e.KeyChar == KEYENTER)
			{
				// Enter commits the text; the return stops the same key from also being tested as
				// Escape.
				EndEdit();
				return;
			}
			if(e.KeyChar == KEYESC)
			{
				// Escape hides the box without writing to the item, so the subitem keeps its
				// original text.
				CancelEdit();
			}
		}

		/// <summary>
		/// Used when the focus is lost from <see cref="EditableListView"/>.
		/// </summary>
		/// <param name="sender">The object used for the call back.</param>
		/// <param name="e">Any details about the focus being lost.</param>
		private void OnEditboxFocusLost(object sender, EventArgs e)
		{
			// Losing focus commits rather than discards the edit, so clicking away keeps the typed
			// text.
			EndEdit();
		}

		/// <summary>
		/// Hides the text box and stop editing any item.
		/// </summary>
		private void CancelEdit()
		{
			m_selectedSubitemIndex = INVALIDSELECTION;
			m_editedItem = null;
			m_editBox.Hide();
		}

		/// <summary>
		/// Hides the textbox, ends editing and save the edit made to the item.
		/// </summary>
		private void EndEdit()
		{
			// Guarded so that repeated calls, for example from a scroll followed by loss of focus,
			// write the text only once.
			if (m_editedItem != null && INVALIDSELECTION != m_selectedSubitemIndex)
			{
				// The text is written back before the state is cleared, because clearing first
				// would lose the target subitem.
				m_editedItem.SubItems[m_selectedSubitemIndex].Text = m_editBox.Text;
				m_editedItem = null;
				m_editBox.Hide();
				m_selectedSubitemIndex = INVALIDSELECTION;
			}
		}
	}
}
