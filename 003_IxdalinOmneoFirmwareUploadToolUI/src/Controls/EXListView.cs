using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Controls
{
	/// <summary>
	/// Override class of listview that allows the insertion of a control into a sub-item.
	/// </summary>
	public class EXListView : ListView
	{
		/// <summary>
		/// Padding around a control.
		/// </summary>
		private const int CONTROL_PADDING = 4;

		/// <summary>
		/// Used to indicate when there is no selected index.
		/// </summary>
		private const int INDEX_NOT_SELECTED = -1;

		/// <summary>
		/// Message Id that deals with scrolling in listview.
		/// </summary>
		private const uint LVM_SCROLL = 0x1014;

		/// <summary>
		/// Message Id for horizontal scrolling.
		/// </summary>
		private const int WM_HSCROLL = 0x0114;

		/// <summary>
		/// Message Id for vertical scrolling.
		/// </summary>
		private const int WM_VSCROLL = 0x0115;

		/// <summary>
		/// Message Id for wheel scrolling.
		/// </summary>
		private const int WM_MOUSEWHEEL = 0x020A;

		/// <summary>
		/// Message Id used for painting.
		/// </summary>
		private const int WM_PAINT = 0x0F;

		/// <summary>
		/// UP
		/// </summary>
		private const string UP_IMAGE_KEY = "up";

		/// <summary>
		/// DOWN
		/// </summary>
		private const string DOWN_IMAGE_KEY = "down";

		/// <summary>
		/// The column last shown with a sort arrow; -1 means none. Kept so the old arrow can be
		/// cleared when the column changes.
		/// </summary>
		private int m_sortcol;

		/// <summary>
		/// Used to draw the background colour of highlighted items.
		/// </summary>
		private Brush m_highlightbrush;

		/// <summary>
		/// List of controls that are to be added into this listview.
		/// </summary>
		private List<EmbeddedControl> m_controls;

		/// <summary>
		/// Used to sort the controls within the listview correctly.
		/// </summary>
		private DeviceColumnSorter m_sorter;

		/// <summary>
		/// Set when embedded controls are attached or detached, or after a sort, and cleared on the
		/// first read of RefreshRequired.
		/// </summary>
		private bool m_bRefreshRequired;

		/// <summary>
		/// WndProc forcing paint refresh control.
		/// </summary>
		public bool RefreshRequired
		{
			get
			{
				// Reading this property also resets the flag, so each request is reported only
				// once to the caller that polls it.
				bool returnValue = m_bRefreshRequired;
				m_bRefreshRequired = false;
				return returnValue;
			}
		}

		/// <summary>
		/// Indicates which column is to be sorted.
		/// </summary>
		public int SortColumn
		{
			get
			{
				return m_sorter.SortColumn;
			}
			set
			{
				m_sorter.SortColumn = value;
			}
		}

		/// <summary>
		/// Indicates the order the column is to be sorted in.
		/// </summary>
		public SortOrder Order
		{
			get
			{
				return m_sorter.Order;
			}
			set
			{
				m_sorter.Order = value;
				// The base Sorting is kept in step with the sorter when not in virtual mode, where
				// a native sort is not allowed.
				if (!VirtualMode)
				{
					Sorting = value;
				}
			}
		}

		/// <summary>
		/// Default constructor.
		/// The comparor used to sort items is set to be the <see cref="DeviceColumnSorter"/>.
		/// <para>The window style for the listview is set to be virtual and double buffered to
		/// reduce flickering and improve performance of displaying the list.</para>
		/// The list of controls is constructed and the sorted column is set to be no column.
		/// A background colour of highlight is used for highlighting selected items.
		/// <para>The list is set to be owner drawn so that the subitems can be drawn correctly.
		/// We also set to be able to display the whole item if necessary.</para>
		/// <para>The list is set to be detail view so that we can display all the subitems.</para>
		/// </summary>
		public EXListView()
		{
			m_sorter = new DeviceColumnSorter();
			DoubleBuffered = true;
			// In virtual mode rows come from m_controls through OnRetrieveVirtualItem, so
			// VirtualListSize has to follow its count.
			VirtualMode = true;
			m_controls = new List<EmbeddedControl>();
			m_sortcol = -1;
			m_highlightbrush = SystemBrushes.Highlight;
			OwnerDraw = true;
			FullRowSelect = true;
			View = View.Details;
			m_bRefreshRequired = false;
		}

		/// <summary>
		/// Selects all items within the list.
		/// </summary>
		public void SelectAll()
		{
			// Sent as a native message with item index -1, which applies the state to every row.
			NativeMethods.SelectAllItems(this);
		}

		/// <summary>
		/// Deselects all items within the list.
		/// </summary>
		public void DeselectAll()
		{
			NativeMethods.DeselectAllItems(this);
		}

		/// <summary>
		/// Sorts the controls so that it matches the order the items are in within the list.
		/// </summary>
		public void EXSort()
		{
			// Only the backing list is reordered; virtual mode then shows the rows in the new
			// order, and the refresh flag tells the caller to repaint.
			m_controls.Sort(m_sorter);
			UpdateImageKey();
			m_bRefreshRequired = true;
		}

		/// <summary>
		/// Retrieves the virtual item.
		/// </summary>
		/// <param name="e"></param>
		protected override void OnRetrieveVirtualItem(RetrieveVirtualItemEventArgs e)
		{
			if (e != null)
			{
				// An index past the list end gets a blank item, because virtual mode requires an
				// item for every requested index.
				if (e.ItemIndex < m_controls.Count)
				{
					e.Item = m_controls[e.ItemIndex].MyListviewItem;
				}
				else
				{
					e.Item = new ListViewItem();
				}
			}
			base.OnRetrieveVirtualItem(e);
		}

		/// <summary>
		/// Method is overriden to check for user scrolling so that the embedded controls
		/// are placed in the correct locations as listview items.
		/// </summary>
		/// <param name="m">The message the listview window has received.</param>
		protected override void WndProc(ref Message m)
		{
			switch(m.Msg)
			{
				// Before each paint every hosted control is shown on a visible row or detached
				// from an off-screen one, so that only visible rows carry child controls.
				case WM_PAINT:
					bool visibilityChanged = false;
					for (int i = 0; i < m_controls.Count; i++)
					{
						EmbeddedControl existingControl = m_controls[i];
						try
						{
							var subItemBounds = existingControl.MySubItem.Bounds;
							// A row counts as visible from the top item's top edge down to the
							// client height. For a top of 20 and a height of 300, y = 25 is shown
							// and y = 310 is hidden.
							if (subItemBounds.Y >= TopItem.Bounds.Top && subItemBounds.Y < ClientRectangle.Height)
							{
								if(!existingControl.IsAttached)
								{
									Controls.Add(existingControl.MyControl);
									m_controls[i].IsAttached = true;
									visibilityChanged = true;
								}
								existingControl.MyControl.Visible = true;
								// The control is inset by 4 pixels on each side. A cell of 100 by
								// 24 at (10, 50) gives bounds of (14, 54) and size 92 by 16.
								existingControl.MyControl.Bounds = new Rectangle(subItemBounds.X + CONTROL_PADDING, subItemBounds.Y + CONTROL_PADDING, subItemBounds.Width - (2 * CONTROL_PADDING), subItemBounds.Height - (2 * CONTROL_PADDING));
							}
							else
							{
								if(existingControl.IsAttached)
								{
									visibilityChanged = true;
									Controls.Remove(existingControl.MyControl);
									m_controls[i].IsAttached = false;
								}
								existingControl.MyControl.Visible = false;
							}
						}
						catch (ArgumentOutOfRangeException)
						{
						}
					}
					if(visibilityChanged)
					{
						m_bRefreshRequired = true;
					}
					break;
				case WM_HSCROLL:
				case WM_VSCROLL:
				case WM_MOUSEWHEEL:
					// Taking focus on scroll lets focus-loss handlers on a hosted control run
					// before the rows move.
					Focus();
					break;
			}

			base.WndProc(ref m);
		}

		/// <summary>
		/// Overrides the drawing process of subitems so that the embedded controls can be displayed
		/// correctly.
		/// </summary>
		/// <param name="e">Parameters for the subitem.</param>
		protected override void OnDrawSubItem(DrawListViewSubItemEventArgs e)
		{
			if (e != null)
			{
				//For the first subitem always draw a background the same colour as the listview background
				//to prevent overlapping with the embedded control placement.
				if (e.ColumnIndex != 0)
				{
					// DrawBackground covers the other columns; column 0 is filled 1 pixel inside
					// its bounds with the window colour so its edge does not overlap the embedded
					// control.
					e.DrawBackground();
				}
				else
				{
					Rectangle backgroundBounds = new Rectangle(e.Bounds.X + 1, e.Bounds.Y + 1, e.Bounds.Width - 2, e.Bounds.Height - 2);
					e.Graphics.FillRectangle(SystemBrushes.Window, backgroundBounds);
				}

				//Indicates if an item is selected and if so highlight the selected item.
				if (SelectedIndices.Contains(e.ItemIndex))
				{
					// The selection highlight is drawn over the whole cell after the background,
					// so it also covers the column 0 inset.
					e.Graphics.FillRectangle(m_highlightbrush, e.Bounds);
				}

				//Work out the text placement within the subitem.
				int y = e.Bounds.Y + (e.Bounds.Height / 2) - (e.SubItem.Font.Height / 2);
				int x = e.Bounds.X + 2;

				//For the first subitem only print text without wrapping.
				if (e.ColumnIndex == 0)
				{
					using (SolidBrush foreGroundBrush = new SolidBrush(e.SubItem.ForeColor))
					using (StringFormat format = new StringFormat(StringFormatFlags.NoWrap))
					{
						e.Graphics.DrawString(e.SubItem.Text, e.SubItem.Font, foreGroundBrush, new Rectangle(
							 x, y, e.Bounds.Width, e.Bounds.Height), format);
					}
				}
				else if (e.SubItem is EXListViewSubItem)
				{
					using (SolidBrush foreGroundBrush = new SolidBrush(e.SubItem.ForeColor))
					{
						e.Graphics.DrawString(e.SubItem.Text, e.SubItem.Font, foreGroundBrush, x, y);
					}
				}
				else
				{
					// Subitems of any other type fall back to default drawing.
					e.DrawDefault = true;
				}
			}
		}

		/// <summary>
		/// Overides the drawing process of the listview so that the default column headers are drawn.
		/// </summary>
		/// <param name="e"></param>
		protected override void OnDrawColumnHeader(DrawListViewColumnHeaderEventArgs e)
		{
			base.OnDrawColumnHeader(e);
			if (e != null)
			{
				e.DrawDefault = true;
			}
		}

		/// <summary>
		/// Method inspects when the mouse is clicked within the boundary of the listview so that
		/// it can determine based on sub-item size if scrolling to the left is required or
		/// if scrolling to the right so that the embedded control can be seen.
		/// </summary>
		/// <param name="e"></param>
		protected override void OnMouseDown(MouseEventArgs e)
		{
			// The base handler runs first, so selection is updated before any scroll.
			base.OnMouseDown(e);
			if (e != null)
			{
				ListViewItem.ListViewSubItem subItem = HitTest(e.X, e.Y).SubItem;
				if (subItem != null)
				{
					// A negative Left means the cell starts off the left edge, so the list is
					// scrolled horizontally by that amount to bring it into view.
					if (subItem.Bounds.Left < 0)
					{
						NativeMethods.SendMessage(Handle, LVM_SCROLL, new IntPtr(subItem.Bounds.Left), IntPtr.Zero);
					}
				}
			}
		}

		/// <summary>
		/// Checks to see if the storted column in listview has changed, and if so indicate
		/// to the user what order the column is sorted in.
		/// </summary>
		private void UpdateImageKey()
		{
			//Clear previous sorted column image.
			if ((m_sortcol >= 0) && (Columns.Count > m_sortcol) && (SortColumn != m_sortcol))
			{
				// The old column's arrow is cleared only when the sort column changes and the old
				// index is still within the column range.
				Columns[m_sortcol].ImageKey = null;
				Columns[m_sortcol].ImageIndex = -1;
				Columns[m_sortcol].TextAlign = HorizontalAlignment.Left;
			}

			if (SortColumn >= 0)
			{
				//Indicates if the column has been re ordered.
				if (SortColumn != m_sortcol)
				{
					m_sortcol = SortColumn;
					// A newly chosen column always starts with the up arrow, matching the
					// Ascending order set in OnColumnClick.
					Columns[SortColumn].ImageKey = UP_IMAGE_KEY;
					//Force system to repaint all images.
					Invalidate();
				}
				else
				{
					//Update column icon.
					if (SortOrder.Ascending == Order)
					{
						Columns[SortColumn].ImageKey = UP_IMAGE_KEY;
					}
					else
					{
						Columns[SortColumn].ImageKey = DOWN_IMAGE_KEY;
					}
				}
			}
			else
			{
				if (m_sortcol != SortColumn)
				{
					m_sortcol = SortColumn;
					//Force system to repaint all images.
					Invalidate();
				}
			}
		}

		/// <summary>
		/// Detects when the user has clicked on a column within listview so that
		/// it can update the column order.
		/// </summary>
		/// <param name="e"></param>
		protected override void OnColumnClick(ColumnClickEventArgs e)
		{
			// Clicks on an empty list are ignored, so no sort state changes.
			if ((Items.Count != 0) && (e != null))
			{
				//Changed column to sort.
				if (e.Column != m_sortcol)
				{
					// A click on a new column starts an ascending sort; repeated clicks go
					// Ascending, then Descending, then None with no sort column.
					SortColumn = e.Column;
					Order = SortOrder.Ascending;
					Invalidate();
				}
				else
				{
					//If current sorted column order changed.
					if (SortOrder.Ascending == Order)
					{
						Order = SortOrder.Descending;
					}
					else
					{
						Order = SortOrder.None;
						SortColumn = INDEX_NOT_SELECTED;
					}
				}
			}

			base.OnColumnClick(e);
		}

		/// <summary>
		/// Allows the method to add the item, the associated control, subitem into the listview.
		/// </summary>
		/// <param name="item">Item to be added.</param>
		/// <param name="control">Control associated with the item.</param>
		/// <param name="subitem">Subitem that contains the control.</param>
		public void AddItem(ListViewItem item, Control control, EXControlListViewSubItem subitem)
		{
			m_controls.Add(new EmbeddedControl(item, control, subitem));
			// VirtualListSize must match the control count, or OnRetrieveVirtualItem is asked for
			// rows that do not exist.
			VirtualListSize = m_controls.Count;
		}

		/// <summary>
		/// Overloaded remove method with a call to the existing method to also update the number
		/// of embedded controls with the number of listview items.
		/// </summary>
		/// <param name="item">The item to be removed.</param>
		public void RemoveItem(ListViewItem item)
		{
			RemoveListViewItem(item);
			VirtualListSize = m_controls.Count;
		}

		/// <summary>
		/// Remove the item from the collection and removes the associated control from the listview.
		/// </summary>
		/// <param name="item">The item the user would like to remove from the listview.</param>
		public void RemoveListViewItem(ListViewItem item)
		{
			for(int index = 0; index < m_controls.Count; ++index)
			{
				if (m_controls[index].MyListviewItem == item)
				{
					EXControlListViewSubItem subItem = m_controls[index].MySubItem;
					// The entry is removed before its control is disposed, so a paint pass cannot
					// reach a disposed control.
					m_controls.RemoveAt(index);
					Control control = subItem.MyControl;
					if (control != null)
					{
						subItem.MyControl = null;
						this.Controls.Remove(control);
						// The list owns the hosted control: it is removed from Controls and
						// disposed here, and the subitem's reference is cleared.
						control.Dispose();
					}
					// Only the first matching entry is removed; if the same item was added twice,
					// the duplicate remains.
					break;
				}
			}
		}

		private static class NativeMethods
		{
			/// <summary>
			/// ListView message for attempting to do a quicker display.
			/// </summary>
			private const int LVM_FIRST = 0x1000;

			/// <summary>
			/// Indicates that the use wishes to change the item state.
			/// </summary>
			private const int LVM_SETITEMSTATE = LVM_FIRST + 43;

			/// <summary>
			/// State flag for a selected item.
			/// </summary>
			private const int LVIS_SELECTED = 2;

			/// <summary>
			/// State value for an item without any state flags.
			/// </summary>
			private const int LVIS_NONE = 0;

			/// <summary>
			/// Message for LVITEM used to detect state changes through mouse clicking.
			/// See https://msdn.microsoft.com/en-us/library/windows/desktop/ms644987(v=vs.85).aspx
			/// </summary>
			[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
			internal struct LVITEM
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
				public int iIndent;
				public int iGroupId;
				public int cColumns; // tile view columns
				public IntPtr puColumns; // tile view columns
			}

			/// <summary>
			/// Method used to select and deselect items within the list.
			/// </summary>
			/// <param name="hWnd">The control that is to send the message.</param>
			/// <param name="m">The message to be sent.</param>
			/// <param name="wParam">Indicates parameter for the member's state.</param>
			/// <param name="lParam">Indicates parameter for the item's lParam member.</param>
			/// <returns></returns>
			[DllImport("user32.dll", EntryPoint = "SendMessage")]
			public static extern IntPtr SendMessage(IntPtr hWnd, uint m, IntPtr wParam, IntPtr lParam);

			/// <summary>
			/// Method used to get an item within the listview.
			/// </summary>
			/// <param name="hWnd">The control that is to send the message.</param>
			/// <param name="msg">The message to be sent.</param>
			/// <param name="wParam">Indicates parameter for the member's state.</param>
			/// <param name="lvi">The item that the message is sent for.</param>
			/// <returns></returns>
			[DllImport("user32.dll", EntryPoint = "SendMessage", CharSet = CharSet.Auto)]
			public static extern IntPtr SendMessageLVItem(IntPtr hWnd, int msg, IntPtr wParam, ref LVITEM lvi);

			/// <summary>
			/// Selects all the items within the given listview.
			/// </summary>
			/// <param name="list">The listview that is to be altered.</param>
			public static void SelectAllItems(ListView list)
			{
				SetItemState(list, new IntPtr(INDEX_NOT_SELECTED),
						 LVIS_SELECTED,
						 LVIS_SELECTED);
			}

			/// <summary>
			/// Deselects all the items within the given listview.
			/// </summary>
			/// <param name="list">The listview that is to be altered.</param>
			public static void DeselectAllItems(ListView list)
			{
				SetItemState(list, new IntPtr(INDEX_NOT_SELECTED),
						 LVIS_SELECTED,
						 LVIS_NONE);
			}

			/// <summary>
			/// Sends a message on what the system should do to the state of a selected item.
			/// </summary>
			/// <param name="list">The listview that is to be altered.</param>
			/// <param name="itemIndex">The item index that is to be altered.</param>
			/// <param name="mask">The mask indicates the parameters to be changing accordingly.</param>
			/// <param name="value">The value for the mask.</param>
			public static void SetItemState(ListView list, IntPtr itemIndex, int mask, int value)
			{
				// Only stateMask and state are filled in; the other fields stay zero, and the
				// state change is applied to the index passed as wParam.
				var lvItem = new LVITEM
				{
					stateMask = mask,
					state = value
				};
				SendMessageLVItem(list.Handle, LVM_SETITEMSTATE, itemIndex, ref lvItem);
			}
		}

		/// <summary>
		/// The listview class used to sort the column within the list using a comparable
		/// object.
		/// </summary>
		private class DeviceColumnSorter : IComparer<EmbeddedControl>
		{
			/// <summary>
			/// The column that contains the name.
			/// </summary>
			private const int COLUMN_NAME = 0;

			/// <summary>
			/// The column that contains the type.
			/// </summary>
			private const int COLUMN_TYPE = 8;

			/// <summary>
			/// The column that contains the embedded progress control.
			/// </summary>
			private const int COLUMN_IMAGES = 11;

			private int m_column;
			private SortOrder m_order = SortOrder.Ascending;
			private CaseInsensitiveComparer m_objectCompare = new CaseInsensitiveComparer(System.Globalization.CultureInfo.CurrentCulture);

			/// <summary>
			/// This method sees if the item is greater than another item.
			/// </summary>
			/// <param name="x">The childs value is greater than the others.</param>
			/// <param name="y">The childs value is less than the others.</param>
			/// <returns></returns>
			public int Compare(EmbeddedControl x, EmbeddedControl y)
			{
				int compareResult = 0;
				if ((x != null) && (y != null) && (SortOrder.None != m_order))
				{
					ListViewItem itemX = x.MyListviewItem;
					ListViewItem itemY = y.MyListviewItem;

					if ((itemX != null) && (itemY != null))
					{
						// Column 11 holds a progress control, so it is compared by progress value
						// instead of by text.
						if (COLUMN_IMAGES != m_column)
						{
							compareResult = m_objectCompare.Compare(itemX.SubItems[m_column].Text, itemY.SubItems[m_column].Text);
						}
						else
						{
							ProgressBar progX = x.MyControl as ProgressBar;
							ProgressBar progY = y.MyControl as ProgressBar;

							// If either control is not a ProgressBar the result stays 0, and the
							// name and type tie-breakers decide.
							if ((progX != null) && (progY != null))
							{
								compareResult = progX.Value.CompareTo(progY.Value);
							}
						}
						//If we get an equal compare result by comparing different columns then instead compare the column that contains the name.
						if ((compareResult == 0) && (COLUMN_NAME != m_column))
						{
							compareResult = m_objectCompare.Compare(itemX.SubItems[COLUMN_NAME].Text, itemY.SubItems[COLUMN_NAME].Text);
						}

						//Check the selected column to see if the items do not have an appropiate mapping between them. For example a client having a device identifier but a device will not.
						if ((compareResult == 0) && (COLUMN_TYPE != m_column))
						{
							compareResult = m_objectCompare.Compare(itemX.SubItems[COLUMN_TYPE].Text, itemY.SubItems[COLUMN_TYPE].Text);
						}
						if (m_order == SortOrder.Descending)
						{
							// The result is negated for Descending, so the order that List.Sort
							// produces is the reverse of the comparer's natural order.
							compareResult = -compareResult;
						}
					}
				}
				return compareResult;
			}

			/// <summary>
			/// This is the listview column that will be sorted.
			/// </summary>
			public int SortColumn
			{
				get
				{
					return m_column;
				}

				set
				{
					m_column = value;
				}
			}

			/// <summary>
			/// This is the order that the listview columns will be sorted in.
			/// </summary>
			public SortOrder Order
			{
				get
				{
					return m_order;
				}
				set
				{
					m_order = value;
				}
			}
		}

		/// <summary>
		/// This class wraps a control and a listview item together.
		/// </summary>
		private class EmbeddedControl
		{
			private Control m_control;
			private ListViewItem m_listviewItem;
			private EXControlListViewSubItem m_subItem;
			/// <summary>
			/// True while the control is in the listview's Controls; changed only by the paint pass
			/// in WndProc.
			/// </summary>
			private bool m_isAttached;

			/// <summary>
			/// This property returns a control.
			/// </summary>
			public Control MyControl
			{
				get
				{
					return m_control;
				}
			}

			/// <summary>
			/// This property returns a listview item.
			/// </summary>
			public ListViewItem MyListviewItem
			{
				get
				{
					return m_listviewItem;
				}
			}

			/// <summary>
			/// This property allows the developer to get a subitem.
			/// </summary>
			public EXControlListViewSubItem MySubItem
			{
				get
				{
					return m_subItem;
				}
			}

			/// <summary>
			/// This property indicates if the control has already been added
			/// to the listview or not.
			/// </summary>
			public bool IsAttached
			{
				get
				{
					return m_isAttached;
				}

				set
				{
					m_isAttached = value;
				}
			}

			/// <summary>
			/// This sets the control, item and subitem.
			/// </summary>
			/// <param name="item">The item we would like to store.</param>
			/// <param name="control">The control we would like to store.</param>
			/// <param name="subItem">The item within the listview that contains the control.</param>
			public EmbeddedControl(ListViewItem item, Control control, EXControlListViewSubItem subItem)
			{
				m_control = control;
				m_listviewItem = item;
				m_subItem = subItem;
				m_isAttached = false;
			}
		}
	}
}
