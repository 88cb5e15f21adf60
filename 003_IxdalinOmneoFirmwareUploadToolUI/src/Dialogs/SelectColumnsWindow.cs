/*
 * Shows a fixed-size modal dialog whose checklist holds the seven column names, and exposes the
 * check states as VisibleColumns. A caller can set the states before showing it and read them back
 * once OK returns.
 */
using System.Drawing;
using System.Windows.Forms;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Dialogs
{
    /// <summary>
    /// Lets the user pick which of the optional device list columns (host name to MAC address) show.
    /// </summary>
    public class SelectColumnsWindow : Form
    {
        /// <summary>
        /// The order here fixes the index of each column in VisibleColumns.
        /// </summary>
        private static readonly string[] ColumnNames = { "Host name", "Serial number", "Inventory code", "Role", "IP address", "Port", "MAC address" };
        private readonly CheckedListBox m_clbColumns;

        public SelectColumnsWindow()
        {
            Text = "Select columns";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            ClientSize = new Size(260, 210);
            // CheckOnClick toggles an item with one click instead of two.
            m_clbColumns = new CheckedListBox { Bounds = new Rectangle(12, 12, 236, 150), CheckOnClick = true };
            m_clbColumns.Items.AddRange(ColumnNames);
            Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Bounds = new Rectangle(92, 175, 75, 23) };
            Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Bounds = new Rectangle(173, 175, 75, 23) };
            Controls.AddRange(new Control[] { m_clbColumns, ok, cancel });
            // Enter and Esc press these buttons, whose DialogResult closes the modal dialog.
            AcceptButton = ok;
            CancelButton = cancel;
        }

        /// <summary>
        /// Gets or sets the visibility of the seven optional columns, in list order.
        /// </summary>
        public bool[] VisibleColumns
        {
            get
            {
                // Always seven entries, one per name, whatever length was set.
                bool[] visible = new bool[ColumnNames.Length];
                for (int i = 0; i < visible.Length; i++)
                {
                    visible[i] = m_clbColumns.GetItemChecked(i);
                }
                return visible;
            }
            set
            {
                // Bounded by both lengths: a five-element array sets items 0 to 4 and leaves 5 and
                // 6 unchanged; extra entries are ignored.
                for (int i = 0; i < ColumnNames.Length && i < value.Length; i++)
                {
                    m_clbColumns.SetItemChecked(i, value[i]);
                }
            }
        }
    }
}
