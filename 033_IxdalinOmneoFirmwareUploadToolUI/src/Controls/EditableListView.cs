/*
 * Details list in which column 1 can be edited in place through one shared TextBox child. A
 * mouse-down on that column places the box over the cell and fills it with the cell text. Enter,
 * loss of focus, scrolling or a column resize commits the text through EndEdit, while Escape
 * discards it through CancelEdit. The row and column under edit are held in m_editedItem and
 * m_selectedSubitemIndex between these calls.
 */
using System;
using System.Windows.Forms;
using System.Drawing;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Controls
{
    public class EditableListView : ListView
    {
        private TextBox m_editBox = new TextBox();
        private const int INVALIDSELECTION = -1;
        private const int WM_HSCROLL = 0x114;
        private const int WM_VSCROLL = 0x115;
        private const int KEYENTER = 13;
        private const int KEYESC = 27;
        private const int EDITABLECOLUMNINDEX = 1;

        private ListViewItem m_editedItem;
        private string m_subItemText;
        private int m_selectedSubitemIndex = -1;

        public EditableListView()
        {
            // setup the TextBox
            m_editBox.Size = new Size(0, 0);
            m_editBox.Location = new Point(0, 0);
            // As a child of the list, the box is positioned in list client coordinates, the same
            // coordinates as item bounds.
            this.Controls.Add(m_editBox);
            m_editBox.KeyPress += new KeyPressEventHandler(OnEditboxKeyPressed);
            m_editBox.LostFocus += new EventHandler(OnEditboxFocusLost);
            // The font is copied once here, so a later change to the list font does not reach the
            // box.
            m_editBox.Font = this.Font;
            m_editBox.BackColor = Color.LightYellow;
            m_editBox.BorderStyle = BorderStyle.Fixed3D;

            m_editBox.Hide();
            m_editBox.Text = String.Empty;
        }

        protected override void OnColumnWidthChanging(ColumnWidthChangingEventArgs e)
        {
            // end the edit if the user resizes a column
            EndEdit();
            base.OnColumnWidthChanging(e);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            m_selectedSubitemIndex = -1;

            // The row is found at x = 10, so a click anywhere across the row hits it whatever the
            // column.
            m_editedItem = GetItemAt(10, e.Y);
            if (m_editedItem != null)
            {
                int xMouse = e.X;
                int xLastPos = 0;
                int xNextPos = Columns[0].Width;
                int i;
                // Walks the column edges left to right. With widths 100, 150 and 80, a click at x
                // = 180 misses column 0 (0 to 100) and matches column 1 (100 to 250). The
                // comparisons are strict, so a click exactly on an edge selects no column.
                for (i = 0; i < Columns.Count; ++i)
                {
                    if (xMouse > xLastPos && xMouse < xNextPos)
                    {
                        m_selectedSubitemIndex = i;
                        break;
                    }

                    xLastPos = xNextPos;
                    if (i < Columns.Count - 1)
                        xNextPos += Columns[i + 1].Width;
                }

                if (m_selectedSubitemIndex == EDITABLECOLUMNINDEX)
                {
                    m_subItemText = m_editedItem.SubItems[m_selectedSubitemIndex].Text;
                    // xLastPos and xNextPos still hold the matched column's edges, so the box
                    // covers exactly that cell.
                    m_editBox.Size = new Size(xNextPos - xLastPos, m_editedItem.Bounds.Bottom - m_editedItem.Bounds.Top);
                    m_editBox.Location = new Point(xLastPos, m_editedItem.Bounds.Y);

                    m_editBox.Show();
                    m_editBox.Text = m_subItemText;
                    m_editBox.SelectAll();
                    m_editBox.Focus();
                }
                else
                {
                    // A click on another column leaves no row under edit, so a later EndEdit
                    // writes nothing.
                    m_editedItem = null;
                }
            }
            base.OnMouseDown(e);
        }

        [System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags = System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)]
        protected override void WndProc(ref System.Windows.Forms.Message m)
        {
            if ((WM_HSCROLL == m.Msg) || (WM_VSCROLL == m.Msg))
            {
                // End editing when we detect that the list is being scrolled
                EndEdit();
            }
            base.WndProc(ref m);
        }

        private void OnEditboxKeyPressed(object sender, KeyPressEventArgs e)
        {
            if (e.KeyChar == KEYENTER)
            {
                EndEdit();
                return;
            }
            if (e.KeyChar == KEYESC)
            {
                CancelEdit();
            }
        }

        private void OnEditboxFocusLost(object sender, EventArgs e)
        {
            EndEdit();
        }

        private void CancelEdit()
        {
            // State is cleared before Hide: if hiding moves focus and raises LostFocus, the
            // EndEdit that follows finds no item and writes nothing.
            m_selectedSubitemIndex = INVALIDSELECTION;
            m_editedItem = null;
            m_editBox.Hide();
        }

        private void EndEdit()
        {
            // Writes the box text back only while an edit is open. The item is cleared before Hide
            // for the same reason as in CancelEdit, so a re-entrant call writes nothing.
            if (null != m_editedItem && INVALIDSELECTION != m_selectedSubitemIndex)
            {
                m_editedItem.SubItems[m_selectedSubitemIndex].Text = m_editBox.Text;
                m_editedItem = null;
                m_editBox.Hide();
                m_selectedSubitemIndex = INVALIDSELECTION;
            }
        }
    }
}
