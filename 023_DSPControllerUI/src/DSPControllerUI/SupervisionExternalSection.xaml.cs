/*
 * Shows and edits an amplifier's device-level supervision flags. Each flag bit i maps to up to
 * three grid checkboxes, found by Tag: i+100 shows the actual alarm state, i+200 the enable
 * setting and i+300 the invert setting. setStateFlags stores the received flag block and refreshes
 * the boxes. Enable and invert clicks change one bit in that stored block and send it to the
 * device through the native fnPtrCommand, so a refresh should come first. setOnline restyles the
 * state LEDs, setAdvanced shows or collapses grid rows, and one AmplifierList window can be opened
 * and fed global check data.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using TGXRemoteAmps;
using System.Runtime.InteropServices;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for SupervisionExternalSection.xaml
    /// </summary>
    public partial class SupervisionExternalSection : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Number of grid rows, 1 to 4, that setAdvanced shows or collapses; row 0 is left alone.
        /// </summary>
        private const int NR_OF_FLAGS = 4;
        /// <summary>
        /// Supplies the native handle hdev used by every command, the tgx flag read by setAdvanced
        /// and the owner window for the amplifier list; it must be set before any click or
        /// setAdvanced call.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Last global check data received, kept so a newly opened amplifier list can be filled at
        /// once.
        /// </summary>
        MGLOBALCHECK_DATA globalcheckdata_;

        /// <summary>
        /// Two native overloads of the same entry point: one sends the whole state flag block, the
        /// other only the invert flags.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI")]
        private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref MSTATEFLAGS_DATA data);
        [DllImport("TGXRemoteAmpsUI")]
        private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref MINVERTFLAGS data);
        /// <summary>
        /// Local copy of the device flags; clicks change bits here before sending, and
        /// setStateFlags replaces it.
        /// </summary>
        private MSTATEFLAGS_DATA data_ = new MSTATEFLAGS_DATA();
        /// <summary>
        /// Open amplifier list window, or null when none is open; at most one exists at a time.
        /// </summary>
        AmplifierList dlg_ = null;
        /// <summary>
        /// Row numbers always shown (stdflags) versus shown only in advanced mode (advflags),
        /// filled in the constructor.
        /// </summary>
        List<int> stdflags = new List<int>();
        List<int> advflags = new List<int>();

        public SupervisionExternalSection()
        {
            InitializeComponent();
            stdflags.Add(1);
            advflags.Add(2);
            advflags.Add(3);
            advflags.Add(4);
        }

        private void detect_Click(object sender, RoutedEventArgs e)
        {
            CheckBox c = sender as CheckBox;
            // Enable boxes carry Tag 200+bit, so Tag 203 gives bit 3; tags outside 200..299 are
            // ignored.
            int tag = int.Parse(c.Tag.ToString()) - 200;

            if (tag >= 0 && tag < 100)
            {
                BIT.setonebit(ref data_.stateflags.dev, tag, c.IsChecked == true ? true : false);
                // The whole flag block is sent, so every other bit in data_ must already match the
                // device.
                fnPtrCommand(globaldevicedata.hdev, CMD.STATEFLAGS_DATA, 0, 0, ref data_);
            }
        }

        private void invert_Click(object sender, RoutedEventArgs e)
        {
            CheckBox c = sender as CheckBox;
            // Invert boxes carry Tag 300+bit, e.g. Tag 305 gives bit 5.
            int tag = int.Parse(c.Tag.ToString()) - 300;

            if (tag >= 0 && tag < 100)
            {
                BIT.setonebit(ref data_.invstateflags.dev, tag, c.IsChecked == true ? true : false);
                // Only the invert part of the block is sent, with the STFLAGINVERT command.
                fnPtrCommand(globaldevicedata.hdev, CMD.STFLAGINVERT, 0, 0, ref data_.invstateflags);
            }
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
        /// Looks only at direct visual children of the given element, so a checkbox nested in
        /// another panel is not found; returns the first match or null.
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
            // Styles change only when the state changes; Online starts false, so a first call with
            // false restyles nothing.
            if (Online != online)
            {
                Online = online;
                int count = VisualTreeHelper.GetChildrenCount(grid);

                for (int index = 0; index < count; index++)
                {
                    var item = VisualTreeHelper.GetChild(grid, index) as CheckBox;

                    if (item != null)
                    {
                        // Every checkbox directly in the grid needs a numeric Tag here, or
                        // int.Parse throws.
                        int tag = int.Parse(item.Tag.ToString());
                        // Only actual-state LEDs (tags below 200) switch between online and
                        // offline looks; enable and invert boxes keep their style.
                        if (tag < 200)
                        {
                            item.Style = (Style)FindResource(online == true ? "RedGreenLedCheckBoxStyle" : "OfflineLedCheckBoxStyle");
                        }
                    }
                }
            }
        }


        /// <summary>
        /// Refreshes the state, enable and invert boxes of flag bit i from data_; boxes not present
        /// in the grid are skipped.
        /// </summary>
        private void UpdateEntry(int i)
        {
            string textbxid;
            CheckBox c;

            textbxid = (i + 100).ToString();                       // ACTUAL STATE ALARM
            c = FindCheckBox(grid, textbxid);
            if (c != null)
            {
                // When bit i is inverted and the device is online, the LED shows the opposite of
                // the raw state, e.g. raw 1 with invert set shows unchecked; offline the raw bit
                // is shown as is.
                if (BIT.getonebit(ref data_.invstateflags.dev, i) && Online == true)             // ACTUAL STATE ALARM  REVERSED
                {
                    c.IsChecked = !BIT.getonebit(ref data_.actualstateflags.dev, i);                      // ACTUAL STATE ALARM  REVERSED
                }
                else
                {
                    c.IsChecked = BIT.getonebit(ref data_.actualstateflags.dev, i);
                }
            }

            textbxid = (i + 200).ToString();                // ENABLE
            c = FindCheckBox(grid, textbxid);
            if (c != null)
            {
                c.IsChecked = BIT.getonebit(ref data_.stateflags.dev, i);
            }

            textbxid = (i + 300).ToString();                // INVERT
            c = FindCheckBox(grid, textbxid);
            if (c != null)
            {
                c.IsChecked = BIT.getonebit(ref data_.invstateflags.dev, i);
            }
        }

        /// <summary>
        /// Sets the state and enable boxes of bit i from the given values rather than data_; the
        /// invert box is left untouched.
        /// </summary>
        private void UpdateSpecificControlByTag(int i, bool actualstateflag, bool stateflag)
        {
            string textbxid;
            CheckBox c;

            textbxid = (i + 100).ToString();                      // ACTUAL STATE ALARM
            c = FindCheckBox(grid, textbxid);
            if (c != null)
            {
                c.IsChecked = actualstateflag;
            }

            textbxid = (i + 200).ToString();                // ENABLE
            c = FindCheckBox(grid, textbxid);
            if (c != null)
            {
                c.IsChecked = stateflag;
            }

        }

        public void setStateFlags(ref MSTATEFLAGS_DATA data)
        {
            data_ = data;

            // Refreshes bits 0 to 55; bits with no boxes in the grid are skipped inside
            // UpdateEntry.
            for (int i = 0; i < 56; i++)
            {
                UpdateEntry(i);
            }

        }

        /// <summary>
        /// Stores the data for lists opened later and forwards it to a list already open.
        /// </summary>
        public void setGlobalCheck(ref MGLOBALCHECK_DATA data)
        {
            globalcheckdata_ = data;
            if (dlg_ != null)
            {
                dlg_.Update(ref data);
            }
        }

        public void setAdvanced(bool value)
        {
            GridLength size = new GridLength(0);
            GridLength def = new GridLength(20);

            // Example: advanced on for a non-tgx device gives rows 1 to 4 a height of 20; advanced
            // off, or a tgx device, keeps only row 1 and collapses rows 2 to 4 to height 0.
            for (int a = 1; a <= NR_OF_FLAGS; a++)
            {
                if (stdflags.IndexOf(a) != -1)
                {
                    grid.RowDefinitions.ElementAt(a).Height = def;
                }
                else if (value == true && advflags.IndexOf(a) != -1 && globaldevicedata.tgx == false)
                {
                    grid.RowDefinitions.ElementAt(a).Height = def;
                }
                else
                {
                    grid.RowDefinitions.ElementAt(a).Height = size;
                }
            }
        }

        private void amplifierlistclosed(object sender, EventArgs e)
        {
            // Clearing the reference lets the next click open a new list.
            dlg_ = null;
        }


        private void selectctrl_Click(object sender, RoutedEventArgs e)
        {
            // A click while the list is open does nothing.
            if (dlg_ == null)
            {
                dlg_ = new AmplifierList();
                dlg_.Owner = (Window)globaldevicedata.mainwindow;
                dlg_.globaldevicedata = globaldevicedata;
                dlg_.ShowInTaskbar = false;
                dlg_.Closed += new EventHandler(amplifierlistclosed);		// addhandler event
                // Mouse position relative to the owner plus the owner's Left and Top gives a
                // screen position; the list opens 50 units right of and below the pointer.
                Point relativePoint = Mouse.GetPosition(dlg_.Owner);			// set the dialog for the current mouse position
                dlg_.Left = relativePoint.X + dlg_.Owner.Left + 50;				// set the dialog for the current mouse position
                dlg_.Top = relativePoint.Y + dlg_.Owner.Top + 50;					// set the dialog for the current mouse position
                // Shares the owner's resources so the list resolves the same styles.
                dlg_.Resources = dlg_.Owner.Resources;
                dlg_.Update(ref globalcheckdata_);
                dlg_.Show();																// open the dialog
            }
        }

        /// <summary>
        /// Any visibility change of this section closes the list, whose Closed handler then clears
        /// dlg_.
        /// </summary>
        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (dlg_ != null)
            {
                dlg_.Close();
            }
        }
    }
}
