/*
 * A WPF control that shows a device's supervision state flags as grid rows of numbered-tag
 * checkboxes: tag 100+i shows the actual state of bit i, 200+i the user detection bit and 300+i
 * the inversion bit. A click on a 200- or 300-range box changes one bit in the cached
 * MSTATEFLAGS_DATA and sends it to the native library with the device handle from
 * globaldevicedata. setStateFlags replaces the cache and refreshes every box from it. setOnline
 * restyles boxes and setAdvanced shows or hides rows using the standard and advanced index lists.
 * At most one AmplifierList window is open at a time, and it receives the global check data.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Collections.Generic;
using System.Windows.Input;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for SupervisionDeviceSection.xaml
    /// </summary>
    public partial class SupervisionDeviceSection : UserControl
    {
        /// <summary>
        /// Used both as an advanced row index and as the first of the source entries 12 to 19 in
        /// the OMNEO/Dante loops.
        /// </summary>
        private const int OMNEO1 = 12;
        /// <summary>
        /// PRIMARY and SECONDARY are bit positions inside each source entry, chosen by the rows
        /// tagged 256 and 257.
        /// </summary>
        private const int PRIMARY = 6;
        private const int SECONDARY = 7;
        /// <summary>
        /// Must be set before any click, because hdev and mainwindow are read from it.
        /// </summary>
        public DEVICE globaldevicedata;
        private MGLOBALCHECK_DATA globalcheckdata_;
        private AmplifierList dlg_;
        private int AMPLIFIERLABELINDEX;
        private int ADVAMPLIFIERLABELINDEX;
        public SupervisionDeviceSection()
        {
            InitializeComponent();
            // Indices are grid row numbers, which equal the flag bit index. Rows in stdflags are
            // always visible, and rows in advflags are visible only in advanced mode.
            stdflags.Add(0);
            stdflags.Add(2);
            stdflags.Add(16);
            advflags.Add(1);
            advflags.Add(3);
            advflags.Add(4);
            advflags.Add(5);
            advflags.Add(8);
            advflags.Add(9);
            advflags.Add(10);
            advflags.Add(11);
            advflags.Add(OMNEO1);
            advflags.Add(14);
            advflags.Add(15);
        }

        /// <summary>
        /// Call this before setAdvanced so that row 13 is counted. A repeated call only adds a
        /// duplicate, which IndexOf treats as already present.
        /// </summary>
        public void setTGX(bool tgx)
        {
            if (!tgx)
            {
                advflags.Add(13);
            }
        }

        /// <summary>
        /// Two overloads of one native entry point that differ only in the struct passed by
        /// reference.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI")]
        private static extern int fnPtrCommand(Int64 h, CMD cmd, int c, int idx, ref MSTATEFLAGS_DATA data);
        [DllImport("TGXRemoteAmpsUI")]
        private static extern int fnPtrCommand(Int64 h, CMD cmd, int c, int idx, ref MINVERTFLAGS data);
        /// <summary>
        /// Cached copy of all flags. Clicks edit it in place, and setStateFlags overwrites it.
        /// </summary>
        private MSTATEFLAGS_DATA data_ = new MSTATEFLAGS_DATA();
        private List<int> stdflags = new List<int>();
        private List<int> advflags = new List<int>();
        /// <summary>
        /// Row 15 stands for the three bits 15, 16 and 17, which share one checkbox.
        /// </summary>
        private int UPDATEFPGA = 15;

        private void detect_Click(object sender, RoutedEventArgs e)
        {
            CheckBox c = sender as CheckBox;
            // For example, tag "215" gives bit 15. Tags outside 200 to 299 are ignored.
            int tag = Int32.Parse(c.Tag.ToString()) - 200;
            if (tag >= 0 && tag < 100)
            {
                if (tag < 56)
                {
                    BIT.setonebit(ref data_.stateflags.dev, tag, c.IsChecked == true);
                    if (tag == UPDATEFPGA)
                    {
                        // Keeps the three FPGA update bits in step, so the OR in
                        // UpdateUpdateEntries matches what was clicked.
                        BIT.setonebit(ref data_.stateflags.dev, UPDATEFPGA + 1, c.IsChecked == true);
                        BIT.setonebit(ref data_.stateflags.dev, UPDATEFPGA + 2, c.IsChecked == true);
                    }
                }
                else
                {
                    //omneo and dante [56], 57
                    tag -= 56;
                    // Tag 256 selects bit 6 and tag 257 selects bit 7.
                    int bit = tag == 0 ? PRIMARY : SECONDARY;
                    // The same bit is written into every source entry from 12 to 19.
                    for (int i = OMNEO1; i < 20; ++i)
                    {
                        BIT.setonebit(ref data_.stateflags.src[i].src, bit, c.IsChecked == true);
                    }
                }
                // The whole struct is sent, so the call also carries every earlier edit held in
                // data_.
                fnPtrCommand(globaldevicedata.hdev, CMD.STATEFLAGS_DATA, 0, 0, ref data_);
            }
        }

        private void invert_Click(object sender, RoutedEventArgs e)
        {
            CheckBox c = sender as CheckBox;
            // For example, tag "315" toggles inversion bit 15. Only the invstateflags part is
            // sent.
            int tag = Int32.Parse(c.Tag.ToString()) - 300;
            if (tag >= 0 && tag < 100)
            {
                BIT.setonebit(ref data_.invstateflags.dev, tag, c.IsChecked == true);
                fnPtrCommand(globaldevicedata.hdev, CMD.STFLAGINVERT, 0, 0, ref data_.invstateflags);
            }
        }

        private void logging_Click(object sender, RoutedEventArgs e)
        {
        }

        public bool Online { get; set; }

        /// <summary>
        /// Checks only the direct visual children of the given element and returns the first box
        /// whose tag text matches, or null.
        /// </summary>
        private static CheckBox FindCheckBox(DependencyObject window, string tag)
        {
            int childrenCount = VisualTreeHelper.GetChildrenCount(window);
            for (int i = 0; i < childrenCount; i++)
            {
                CheckBox cb = VisualTreeHelper.GetChild(window, i) as CheckBox;
                if (cb != null && cb.Tag != null && cb.Tag.ToString() == tag)
                {
                    return cb;
                }
            }
            return null;
        }

        /// <summary>
        /// Does nothing unless the state changes. The stored Online value also decides whether
        /// UpdateEntry applies inversion.
        /// </summary>
        public void setOnline(bool online)
        {
            if (Online != online)
            {
                Online = online;
                int childrenCount = VisualTreeHelper.GetChildrenCount(grid);
                for (int i = 0; i < childrenCount; i++)
                {
                    CheckBox  cb = VisualTreeHelper.GetChild(grid, i) as CheckBox;
                    if (cb != null)
                    {
                        // Every checkbox directly in grid needs a numeric Tag, or Int32.Parse
                        // throws.
                        int tag = Int32.Parse(cb.Tag.ToString());
                        if (tag < 200)      //only stateflags
                        {
                            cb.Style = (Style)FindResource(online ? "RedGreenLedCheckBoxStyle" : "OfflineLedCheckBoxStyle");
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Fills the three boxes of row i. The actual box is flipped only when the inversion bit is
        /// set and the device is online: with inversion set and an actual bit of 1, it shows
        /// unchecked while online and checked while offline.
        /// </summary>
        private void UpdateEntry(int i)
        {
            string tag;
            CheckBox cb;
            tag = (i + 100).ToString();
            cb = FindCheckBox(grid, tag);
            if (cb != null)
            {
                if (BIT.getonebit(ref data_.invstateflags.dev, i) && Online)
                {
                    cb.IsChecked = !BIT.getonebit(ref data_.actualstateflags.dev, i);
                }
                else
                {
                    cb.IsChecked = BIT.getonebit(ref data_.actualstateflags.dev, i);
                }
            }

            tag = (i + 200).ToString();
            cb = FindCheckBox(grid, tag);
            if (cb != null)
            {
                cb.IsChecked = BIT.getonebit(ref data_.stateflags.dev, i);
            }

            tag = (i + 300).ToString();
            cb = FindCheckBox(grid, tag);
            if (cb != null)
            {
                cb.IsChecked = BIT.getonebit(ref data_.invstateflags.dev, i);
            }

        }

        /// <summary>
        /// A box is checked if the bit is set in any of the sources 12 to 19. These rows have no
        /// 300-range box to update.
        /// </summary>
        private void UpdateOmneoDanteControls(int tag, int bit)
        {
            bool user = false;
            bool actual = false;
            for (int i = OMNEO1; i < 20; ++i)
            {
                user |= BIT.getonebit(ref data_.stateflags.src[i].src, bit);
                actual |= BIT.getonebit(ref data_.actualstateflags.src[i].src, bit);
            }

            string tg;
            CheckBox cb;
            tg = (tag + 100).ToString();
            cb = FindCheckBox(grid, tg);
            if (cb != null)
            {
                cb.IsChecked = actual;
            }

            tg = (tag + 200).ToString();
            cb = FindCheckBox(grid, tg);
            if (cb != null)
            {
                cb.IsChecked = user;
            }
        }

        /// <summary>
        /// Each box is checked when any of bits 15, 16 or 17 is set, matching how detect_Click
        /// writes them together.
        /// </summary>
        private void UpdateUpdateEntries()
        {
            string tag;
            CheckBox cb;
            tag = (UPDATEFPGA + 100).ToString();
            cb = FindCheckBox(grid, tag);
            if (cb != null)
            {
                cb.IsChecked = BIT.getonebit(ref data_.actualstateflags.dev, UPDATEFPGA) || BIT.getonebit(ref data_.actualstateflags.dev, UPDATEFPGA + 1) || BIT.getonebit(ref data_.actualstateflags.dev, UPDATEFPGA + 2);
            }

            tag = (UPDATEFPGA + 200).ToString();
            cb = FindCheckBox(grid, tag);
            if (cb != null)
            {
                cb.IsChecked = BIT.getonebit(ref data_.stateflags.dev, UPDATEFPGA) || BIT.getonebit(ref data_.stateflags.dev, UPDATEFPGA + 1) || BIT.getonebit(ref data_.stateflags.dev, UPDATEFPGA + 2);
            }
        }

        /// <summary>
        /// The struct is copied into data_. Bits 16 and 17 still go through UpdateEntry for their
        /// own tags.
        /// </summary>
        public void setStateFlags(ref MSTATEFLAGS_DATA data)
        {
            data_ = data;
            for (int i = 0; i < 56; ++i)
            {
                if(i != UPDATEFPGA)
                {
                    UpdateEntry(i);
                }
                else
                {
                    UpdateUpdateEntries();
                }
            }
            // Rows 56 and 57 summarise OMNEO/Dante primary and secondary across the sources.
            UpdateOmneoDanteControls(56, PRIMARY);
            UpdateOmneoDanteControls(57, SECONDARY);
        }

        /// <summary>
        /// Stored so that a list window opened later starts from the latest data.
        /// </summary>
        public void setGlobalCheck(ref MGLOBALCHECK_DATA data)
        {
            globalcheckdata_ = data;
            if(dlg_ != null)
            {
                dlg_.Update(ref data);
            }
        }

        /// <summary>
        /// Handles rows 0 to 57, so grid must define at least 58 rows. Hidden rows get height 0.
        /// </summary>
        public void setAdvanced(bool value)
        {
            GridLength glzero = new GridLength(0);
            GridLength standard = new GridLength(20.0);
            for (int i = 0; i < 58; ++i)
            {
                if (stdflags.IndexOf(i) != -1)
                {
                    //standard
                    grid.RowDefinitions.ElementAt(i).Height = standard;
                }
                else if (value && advflags.IndexOf(i) != -1)
                {
                    //advanced
                    grid.RowDefinitions.ElementAt(i).Height = standard;
                }
                else
                {
                    //non standard, hidden
                    grid.RowDefinitions.ElementAt(i).Height = glzero;
                }
            }
            //set title
            int newtitleindex = value ? ADVAMPLIFIERLABELINDEX : AMPLIFIERLABELINDEX;
            // Moves the title to the label row for the current mode.
            Grid.SetRow(title, newtitleindex);
        }

        private void amplifierlistclosed(object sender, System.EventArgs e)
        {
            // Clearing the reference lets the next click create a new window.
            dlg_ = null;
        }

        private void selectctrl_Click(object sender, RoutedEventArgs e)
        {
            if (dlg_ == null)
            {
                // A new window is created only when none is open, so a repeated click does
                // nothing.
                dlg_ = new AmplifierList();
                dlg_.Owner = (Window)globaldevicedata.mainwindow;
                dlg_.globaldevicedata = globaldevicedata;
                dlg_.ShowInTaskbar = false;
                dlg_.Closed += new System.EventHandler(amplifierlistclosed);
                //especially OMNEO errors must be displayed on top of the main window
                Point mouselocation = Mouse.GetPosition(dlg_.Owner);
                // Mouse.GetPosition gives coordinates relative to the owner, so the owner's
                // position is added to reach screen coordinates. The window is then placed 50
                // units right of and below the cursor.
                dlg_.Left = mouselocation.X + dlg_.Owner.Left + 50;
                dlg_.Top = mouselocation.Y + dlg_.Owner.Top + 50;
                // The window shares the owner's resources so that the same named styles resolve.
                dlg_.Resources = dlg_.Owner.Resources;
                // Seeds the window with the last data stored by setGlobalCheck.
                dlg_.Update(ref globalcheckdata_);
                dlg_.Show();
            }
        }
        
        /// <summary>
        /// Any visibility change, whether shown or hidden, closes the list window, and its Closed
        /// handler then clears dlg_.
        /// </summary>
        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if(dlg_ != null)
            {
                dlg_.Close();
            }
        }
    }
}
