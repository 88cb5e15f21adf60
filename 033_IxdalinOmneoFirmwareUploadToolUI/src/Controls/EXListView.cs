/*
 * Shows an owner-drawn list in virtual mode, where each row can carry a live WinForms control
 * placed over one of its sub-items. Rows are EmbeddedControl entries in m_controls, and their
 * order there is the display order, because OnRetrieveVirtualItem hands out items by index and
 * EXSort reorders the list with DeviceColumnSorter. On every WM_PAINT, each row's control is
 * attached, moved and shown while its sub-item is on screen, and detached and hidden when it is
 * not. Column clicks only update the sort column, the order and the header image keys; the rows
 * are reordered only when EXSort is called. RefreshRequired reports, and then clears, whether a
 * sort or an attach change has happened.
 */
using System;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using System.Windows.Forms;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Controls
{
    public class EXListView : ListView
    {
        /// <summary>
        /// Gap in pixels left between an embedded control and each edge of its sub-item cell;
        /// WndProc applies it on all four sides.
        /// </summary>
        private const int CONTROL_PADDING = 4;
        private const int INDEX_NOT_SELECTED = -1;
        /// <summary>
        /// LVM_FIRST (4096) plus 20, the list-view scroll message; OnMouseDown sends it with a
        /// horizontal pixel amount in wParam.
        /// </summary>
        private const uint LVM_SCROLL = (4096 + 20);

        private const int WM_HSCROLL = 0x114;
        private const int WM_VSCROLL = 0x115;
        private const int WM_MOUSEWHEEL = 0x20A;
        private const int WM_PAINT = 15;

        /// <summary>
        /// Last column clicked, -1 until the first click; OnColumnClick compares against it to tell
        /// a new column from a repeated click.
        /// </summary>
        private int m_sortcol;
        private Brush m_highlightbrush;
        /// <summary>
        /// Rows in display order: entry i here is virtual item i.
        /// </summary>
        private List<EmbeddedControl> m_controls;
        private DeviceColumnSorter m_sorter;
        /// <summary>
        /// Raised by EXSort and by a paint that attaches or detaches a control; cleared only by
        /// reading RefreshRequired.
        /// </summary>
        private bool m_bRefreshRequired;

        public bool RefreshRequired
        {
            // Read-and-clear: returns true once after such an event, then false until the next
            // one.
            get
            {
                bool bReturn = m_bRefreshRequired;
                m_bRefreshRequired = false;
                return bReturn;
            }
        }
        /// <summary>
        /// Passes straight through to the sorter, so setting it affects the next EXSort but not
        /// m_sortcol or the header image keys.
        /// </summary>
        public int SortColumn
        {
            get { return m_sorter.SortColumn; }
            set { m_sorter.SortColumn = value; }
        }

        public SortOrder Order
        {
            get { return m_sorter.Order; }
            set { m_sorter.Order = value; }
        }
        /// <summary>
        /// VirtualMode means items come only from OnRetrieveVirtualItem, and OwnerDraw routes cell
        /// painting through OnDrawSubItem and OnDrawColumnHeader.
        /// </summary>
        public EXListView()
        {
            m_sorter = new DeviceColumnSorter();
            DoubleBuffered = true;
            VirtualMode = true;
            m_controls = new List<EmbeddedControl>();
            m_sortcol = -1;
            m_highlightbrush = SystemBrushes.Highlight;
            OwnerDraw = true;
            FullRowSelect = true;
            View = System.Windows.Forms.View.Details;
            m_bRefreshRequired = false;
        }

        /// <summary>
        /// Selects every item with one native message instead of visiting each virtual item.
        /// </summary>
        public void SelectAll()
        {
            NativeMethods.SelectAllItems(this);
        }

        public void DeselectAll()
        {
            NativeMethods.DeselectAllItems(this);
        }

        /// <summary>
        /// Sorts the row list in place using the sorter's current column and order; it does not
        /// invalidate the list, it only raises the refresh flag.
        /// </summary>
        public void EXSort()
        {
            m_controls.Sort(m_sorter);
            m_bRefreshRequired = true;
        }

        /// <summary>
        /// An index at or past the row count gets a blank item, so the list always receives an item
        /// and never null.
        /// </summary>
        protected override void OnRetrieveVirtualItem(RetrieveVirtualItemEventArgs e)
        {
            if (e.ItemIndex < m_controls.Count)
            {
                e.Item = m_controls[e.ItemIndex].MyListviewItem;
            }
            else
            {
                e.Item = new ListViewItem();
            }
            base.OnRetrieveVirtualItem(e);
        }

        [System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags = System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)]
        protected override void WndProc(ref System.Windows.Forms.Message m)
        {
            switch (m.Msg)
            {
                // Before the base paint, reposition the embedded controls. A row counts as visible
                // when its sub-item top lies between the top item's top and the client height.
                case WM_PAINT:
                    bool bRepaint = false;
                    for (int i = 0; i < m_controls.Count; ++i)
                    {
                        EmbeddedControl embeddedControl = m_controls[i];
                        // A row whose Bounds lookup throws ArgumentOutOfRangeException is skipped
                        // for this paint, and the loop goes on to the next row.
                        try
                        {
                            Rectangle subItemRect = embeddedControl.MySubItem.Bounds;

                            if (subItemRect.Y >= TopItem.Bounds.Top && subItemRect.Y < ClientRectangle.Height)
                            {
                                if (!embeddedControl.IsAttached)
                                {
                                    // Controls are attached lazily, so only rows on screen have
                                    // child controls; the change is recorded so that
                                    // RefreshRequired reports it.
                                    Controls.Add(embeddedControl.MyControl);
                                    m_controls[i].IsAttached = true;
                                    bRepaint = true;
                                }
                                embeddedControl.MyControl.Visible = true;

                                // Inset by CONTROL_PADDING on every side: a cell at (100, 40)
                                // sized 80 by 24 gives a control at (104, 44) sized 72 by 16.
                                embeddedControl.MyControl.Bounds = new Rectangle(subItemRect.X + CONTROL_PADDING,
                                                                                    subItemRect.Y + CONTROL_PADDING,
                                                                                    subItemRect.Width - 2 * CONTROL_PADDING,
                                                                                    subItemRect.Height - 2 * CONTROL_PADDING);
                            }
                            else
                            {
                                // A control that has scrolled off is removed from Controls but not
                                // disposed, so a later paint can reattach it.
                                if (embeddedControl.IsAttached)
                                {
                                    bRepaint = true;
                                    Controls.Remove(embeddedControl.MyControl);
                                    m_controls[i].IsAttached = false;
                                }
                                embeddedControl.MyControl.Visible = false;
                            }
                        }
                        catch (ArgumentOutOfRangeException)
                        {
                        }
                    }

                    if (bRepaint)
                    {
                        m_bRefreshRequired = true;
                    }

                    break;
                // Scrolling messages and the mouse wheel move focus to the list itself before the
                // base handler processes them.
                case WM_HSCROLL:
                case WM_VSCROLL:
                case WM_MOUSEWHEEL:
                    Focus();
                    break;
            }

            base.WndProc(ref m);
        }

        /// <summary>
        /// Column 0 gets a window-colored fill inset by one pixel, and other columns get the
        /// default background. A selected row is then overpainted with the highlight brush across
        /// the full cell bounds, before its text is drawn.
        /// </summary>
        protected override void OnDrawSubItem(DrawListViewSubItemEventArgs e)
        {
            Rectangle rc;
            if (0 == e.ColumnIndex)
            {
                rc = new Rectangle(e.Bounds.X + 1, e.Bounds.Y + 1, e.Bounds.Width - 2, e.Bounds.Height - 2);
                e.Graphics.FillRectangle(SystemBrushes.Window, rc);
            }
            else
            {
                e.DrawBackground();
            }

            if (SelectedIndices.Contains(e.ItemIndex))
            {
                e.Graphics.FillRectangle(m_highlightbrush, e.Bounds);
            }

            // Centres the text vertically: bounds Y 40, height 24 and font height 14 give 40 + (12
            // - 7) = 45.
            int yPos = e.Bounds.Y + ((e.Bounds.Height / 2) - (e.SubItem.Font.Height / 2));
            int xPos = e.Bounds.X + 2;
            if (0 == e.ColumnIndex)
            {
                using (SolidBrush textBrush = new SolidBrush(e.SubItem.ForeColor))
                using (StringFormat textFormat = new StringFormat(StringFormatFlags.NoWrap))
                {
                    // NoWrap keeps first-column text on one line inside its cell rectangle.
                    e.Graphics.DrawString(e.SubItem.Text, e.SubItem.Font, textBrush,
                        new RectangleF(xPos, yPos, e.Bounds.Width, e.Bounds.Height), textFormat);
                }
            }
            else
            {
                // EXListViewSubItem cells are drawn here, including EXControlListViewSubItem
                // cells, whose empty text sits under their control. Any other sub-item falls back
                // to default drawing.
                EXListViewSubItem subItem = e.SubItem as EXListViewSubItem;
                if (null != subItem)
                {
                    using (SolidBrush textBrush = new SolidBrush(e.SubItem.ForeColor))
                    {
                        e.Graphics.DrawString(e.SubItem.Text, e.SubItem.Font, textBrush, xPos, yPos);
                    }
                }
                else
                {
                    e.DrawDefault = true;
                }
            }
        }

        /// <summary>
        /// Headers are left to system drawing even though OwnerDraw is on.
        /// </summary>
        protected override void OnDrawColumnHeader(DrawListViewColumnHeaderEventArgs e)
        {
            base.OnDrawColumnHeader(e);
            e.DrawDefault = true;
        }

        /// <summary>
        /// A negative Left is sent as the horizontal scroll amount: for example, Left -30 scrolls
        /// 30 pixels so that the clicked cell starts at the left edge.
        /// </summary>
        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            ListViewHitTestInfo info = HitTest(e.X, e.Y);
            ListViewItem.ListViewSubItem subItem = info.SubItem;
            if (null != subItem)
            {
                Rectangle subItemRect = subItem.Bounds;
                if (subItemRect.Left < 0)
                {
                    // Our control(s) must lie within the column bounds.  Adjust list scroll position if needed.
                    NativeMethods.SendMessage(Handle, LVM_SCROLL, (System.IntPtr)subItem.Bounds.Left, System.IntPtr.Zero);
                }
            }
        }

        /// <summary>
        /// On an empty list only the base handler runs. Otherwise, a click on a new column sets
        /// ascending with image key "up", and repeated clicks on the same column alternate between
        /// descending ("down") and ascending. The toggle reads the ListView's Sorting property, so
        /// every branch sets Sorting and the sorter's Order together.
        /// </summary>
        protected override void OnColumnClick(ColumnClickEventArgs e)
        {
            if (0 < Items.Count)
            {
                // Remove any sort indicators on the other columns
                for (int i = 0; i < Columns.Count; ++i)
                {
                    // Clears every column's image key first, so only the clicked column shows an
                    // indicator.
                    Columns[i].ImageKey = null;
                }
                if (e.Column != m_sortcol)
                {
                    // If a new column was clicked, sort in ascending mode first
                    m_sortcol = e.Column;
                    m_sorter.SortColumn = e.Column;
                    Sorting = SortOrder.Ascending;
                    m_sorter.Order = SortOrder.Ascending;
                    Columns[e.Column].ImageKey = "up";
                    Invalidate();
                }
                else if (System.Windows.Forms.SortOrder.Ascending == Sorting)
                {
                    // Otherwise toggle the sort order between descending/ascending
                    Sorting = SortOrder.Descending;
                    m_sorter.Order = SortOrder.Descending;
                    Columns[e.Column].ImageKey = "down";
                }
                else
                {
                    Sorting = SortOrder.Ascending;
                    m_sorter.Order = SortOrder.Ascending;
                    Columns[e.Column].ImageKey = "up";
                }
            }
            base.OnColumnClick(e);
        }

        /// <summary>
        /// Appends the row at the end of the display order and grows VirtualListSize to match, so
        /// the new row can be retrieved.
        /// </summary>
        public void AddItem(ListViewItem item, Control control, EXControlListViewSubItem subitem)
        {
            m_controls.Add(new EmbeddedControl(item, control, subitem));
            VirtualListSize = m_controls.Count;
        }

        public void RemoveItem(ListViewItem item)
        {
            RemoveListViewItem(item);
            VirtualListSize = m_controls.Count;
        }

        /// <summary>
        /// Removes only the first row whose item is the same reference, and does nothing if none
        /// matches. The control it disposes is the one held by that row's sub-item, and that
        /// reference is cleared before removal. VirtualListSize is left unchanged here; RemoveItem
        /// updates it afterwards.
        /// </summary>
        public void RemoveListViewItem(ListViewItem item)
        {
            for (int i = 0; i < m_controls.Count; ++i)
            {
                if (m_controls[i].MyListviewItem == item)
                {
                    EXControlListViewSubItem subItem = m_controls[i].MySubItem;
                    m_controls.RemoveAt(i);

                    Control controlToRemove = subItem.MyControl;
                    if (null != controlToRemove)
                    {
                        subItem.MyControl = null;
                        Controls.Remove(controlToRemove);
                        controlToRemove.Dispose();
                    }
                    return;
                }
            }
        }

        /// <summary>
        /// Orders rows by sub-item text, case-insensitively under the current culture.
        /// </summary>
        class DeviceColumnSorter : IComparer<EmbeddedControl>
        {
            private int m_column;
            private SortOrder m_order = SortOrder.Ascending;
            private System.Collections.CaseInsensitiveComparer m_objectCompare = new System.Collections.CaseInsensitiveComparer(System.Globalization.CultureInfo.CurrentCulture);

            /// <summary>
            /// A tie on the sort column falls back to column 0 and then to column 8, skipping a
            /// step when it is the sort column itself; the result is negated for descending order.
            /// Example: sorting on column 3 with equal texts and column 0 values "Amp" and "amp"
            /// (equal ignoring case) leaves column 8 to decide. SortOrder.None or a null item gives
            /// 0. Once a tie reaches column 8, both items need at least nine sub-items.
            /// </summary>
            public int Compare(EmbeddedControl x, EmbeddedControl y)
            {
                int result = 0;

                if (SortOrder.None != m_order)
                {
                    ListViewItem lviX = x.MyListviewItem;
                    ListViewItem lviY = y.MyListviewItem;

                    if (null != lviX && null != lviY)
                    {
                        result = m_objectCompare.Compare(lviX.SubItems[m_column].Text, lviY.SubItems[m_column].Text);

                        // Secondary sort priority:  Device name
                        if ((0 == result) && (0 != m_column))
                        {
                            result = m_objectCompare.Compare(lviX.SubItems[0].Text, lviY.SubItems[0].Text);
                        }

                        // Third sort priority:  Material Number
                        const int MATERIALNUMBERINDEX = 8;
                        if ((0 == result) && (MATERIALNUMBERINDEX != m_column))
                        {
                            result = m_objectCompare.Compare(lviX.SubItems[MATERIALNUMBERINDEX].Text, lviY.SubItems[MATERIALNUMBERINDEX].Text);
                        }

                        result = (SortOrder.Descending == m_order) ? -result : result;
                    }
                }
                return result;
            }

            /// <summary>
            /// Gets and sets the column on which the list will be sorted
            /// </summary>
            public int SortColumn
            {
                get { return m_column; }
                set { m_column = value; }
            }

            /// <summary>
            /// The ordering of the list when sorted
            /// </summary>
            public SortOrder Order
            {
                get { return m_order; }
                set { m_order = value; }
            }
        }

        /// <summary>
        /// One row: its ListViewItem, the control placed over it, and the sub-item whose bounds
        /// position that control. IsAttached mirrors whether the control is in the list's Controls
        /// collection, and only WndProc changes it.
        /// </summary>
        private class EmbeddedControl
        {
            private Control m_control;
            private ListViewItem m_listviewItem;
            private EXControlListViewSubItem m_subItem;
            private bool m_isAttached;

            public Control MyControl
            {
                get { return m_control; }
            }
            public ListViewItem MyListviewItem
            {
                get { return m_listviewItem; }
            }

            public EXControlListViewSubItem MySubItem
            {
                get { return m_subItem; }
            }
            public bool IsAttached
            {
                get { return m_isAttached; }
                set { m_isAttached = value; }
            }

            public EmbeddedControl(ListViewItem item, Control control, EXControlListViewSubItem subItem)
            {
                m_control = control;
                m_listviewItem = item;
                m_subItem = subItem;
                m_isAttached = false;
            }
        }

        /// <summary>
        /// Wrapping the unmanaged SendMessage of user32.dll for later use
        /// </summary>
        private static class NativeMethods
        {
            private const int LVM_FIRST = 0x1000;
            private const int LVM_SETITEMSTATE = (LVM_FIRST + 43);

            [DllImport("user32.dll", EntryPoint = "SendMessage")]
            public static extern System.IntPtr SendMessage(System.IntPtr hWnd, uint m, System.IntPtr wParam, System.IntPtr lParam);

            [DllImport("user32.dll", EntryPoint = "SendMessage", CharSet = CharSet.Auto)]
            public static extern System.IntPtr SendMessageLVItem(System.IntPtr hWnd, int msg, int wParam, ref LVITEM lvi);

            /// <summary>
            /// Index -1 makes LVM_SETITEMSTATE apply to every item; with both mask and value set to
            /// the selected bit, selection is turned on.
            /// </summary>
            public static void SelectAllItems(ListView list)
            {
                const int ALL_ITEMS = -1;
                const int SELECTED_STATE = 0x0002;
                SetItemState(list, ALL_ITEMS, SELECTED_STATE, SELECTED_STATE);
            }

            /// <summary>
            /// Same mask with value 0, which clears the selected bit on every item.
            /// </summary>
            public static void DeselectAllItems(ListView list)
            {
                const int ALL_ITEMS = -1;
                const int SELECTED_STATE = 0x0002;
                SetItemState(list, ALL_ITEMS, SELECTED_STATE, 0);
            }

            /// <summary>
            /// Only state and stateMask are filled in, which are the fields this message reads;
            /// every other field stays zero.
            /// </summary>
            public static void SetItemState(ListView list, int itemIndex, int mask, int value)
            {
                LVITEM lvItem = new LVITEM();
                lvItem.stateMask = mask;
                lvItem.state = value;
                SendMessageLVItem(list.Handle, LVM_SETITEMSTATE, itemIndex, ref lvItem);
            }

            /// <summary>
            /// Sequential layout with Auto charset mirrors the native list-view item structure
            /// field by field.
            /// </summary>
            [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
            public struct LVITEM
            {
                public int mask;
                public int iItem;
                public int iSubItem;
                public int state;
                public int stateMask;
                [MarshalAs(UnmanagedType.LPTStr)]
                public string pszText;
                public int cchTextMax;
                public int iImage;
                public IntPtr lParam;

                // WinVistaMask
                public int iIndent;

                // Windows7 Mask
                public int iGroupId;
                public int cColumns;
                public IntPtr puColumns;
            }
        }
    }

    /// <summary>
    /// Marker type: OnDrawSubItem draws these sub-items itself instead of falling back to default
    /// drawing.
    /// </summary>
    public class EXListViewSubItem : ListViewItem.ListViewSubItem
    {
        public EXListViewSubItem(string text)
        {
            Text = text;
        }
    }

    /// <summary>
    /// Starts with empty text and holds the control that RemoveListViewItem removes and disposes.
    /// </summary>
    public class EXControlListViewSubItem : EXListViewSubItem
    {
        private System.Windows.Forms.Control m_control;
        public System.Windows.Forms.Control MyControl
        {
            get { return m_control; }
            set { m_control = value; }
        }

        public EXControlListViewSubItem() : base(string.Empty)
        {
        }
    }
}
