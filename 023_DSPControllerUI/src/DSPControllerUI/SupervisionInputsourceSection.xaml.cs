/*
 * Shows the supervision flags of one input source group, selected by this control's own Tag as an
 * index into the src array. Checkbox Tag 100+i shows the actual state of bit i and Tag 200+i its
 * enable setting. setStateFlags stores the received block and refreshes the boxes; an enable click
 * changes one bit in that stored block and sends all of it to the device through the native
 * fnPtrCommand. setOnline switches the state LEDs between online and offline styles.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Media;
using TGXRemoteAmps;
using System.Runtime.InteropServices;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for SupervisionInputsourceSection.xaml
    /// </summary>
    public partial class SupervisionInputsourceSection : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Supplies the native handle hdev for commands; it must be set before any click.
        /// </summary>
        public DEVICE globaldevicedata;

        [DllImport("TGXRemoteAmpsUI")]
        private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref MSTATEFLAGS_DATA data);
        private MSTATEFLAGS_DATA data_ = new MSTATEFLAGS_DATA();

        List<int> flags = new List<int>(); 

        public SupervisionInputsourceSection()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Text of the title label; reading it requires the label's Content to be set.
        /// </summary>
        public String Title
        {
            get
            {
                return title.Content.ToString();
            }
            set
            {
                title.Content = value;
            }
        }

        private void detect_Click(object sender, RoutedEventArgs e)
        {
            CheckBox c = sender as CheckBox;
            // The section's own Tag selects the group; it must be numeric and a valid index into
            // src.
            int groupid = int.Parse(this.Tag.ToString());
            int tag = int.Parse(c.Tag.ToString());

            // Tag 205 sets bit 5 of this group's enable mask; other tags change no bit.
            if (tag >= 200 && tag < 300)        // enable
            {
                int no = tag - 200;
                BIT.setonebit(ref data_.stateflags.src[groupid].src, no, c.IsChecked == true ? true : false);   
            }
            // The full block, holding every group's flags as kept in data_, is sent after each
            // click.
            fnPtrCommand(globaldevicedata.hdev, CMD.STATEFLAGS_DATA, 0, 0, ref data_);
        }

        private void logging_Click(object sender, RoutedEventArgs e)
        {

        }

        public bool Online
        {
            get;
            set;
        }

        /// <summary>
        /// Searches direct children only and returns the first box with a matching Tag, or null.
        /// </summary>
        private static CheckBox FindCheckBox(DependencyObject window, String tag)
        {
            int count = VisualTreeHelper.GetChildrenCount(window);

            for (int i = 0; i < count; i++)
            {
                var item = VisualTreeHelper.GetChild(window, i) as CheckBox;

                if (item != null && item.Tag != null && item.Tag.ToString() == tag)
                {
                    return item;
                }
            }

            return null;
        }

        public void setOnline(bool online)
        {
            // Restyles only on a change; Online starts false.
            if (Online != online)
            {
                Online = online;
                int count = VisualTreeHelper.GetChildrenCount(grid);

                for (int index = 0; index < count; index++)
                {
                    var item = VisualTreeHelper.GetChild(grid, index) as CheckBox;

                    if (item != null)
                    {
                        int tag = int.Parse(item.Tag.ToString());
                        // Tags below 200 are state LEDs; enable boxes keep their style.
                        if (tag < 200)
                        {
                            item.Style = (Style)FindResource(online == true ? "RedGreenLedCheckBoxStyle" : "OfflineLedCheckBoxStyle");
                        }
                    }
                }
            }
        }

        public void setStateFlags(ref MSTATEFLAGS_DATA data)
        {
            data_ = data;
            int groupid = int.Parse(this.Tag.ToString());

            // Covers bits 0 to 55 of this group; bits with no box in the grid are skipped.
            for (int i = 0; i < 56; i++)
            {
                string textbxid = (i + 100).ToString();                // ACTUAL STATE ALARM
                CheckBox cb = FindCheckBox(grid, textbxid);
                if (cb != null)
                {
                    cb.IsChecked = BIT.getonebit(ref data.actualstateflags.src[groupid].src, i);
                }

                textbxid = (i + 200).ToString();                // ENABLE
                cb = FindCheckBox(grid, textbxid);
                if (cb != null)
                {
                    cb.IsChecked = BIT.getonebit(ref data.stateflags.src[groupid].src, i);
                }

            }

        }

        public void setAdvanced(bool value)
        {

        }
    }
}
