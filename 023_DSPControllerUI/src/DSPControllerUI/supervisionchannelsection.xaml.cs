/*
 * Shows and edits one channel's supervision state in a grid of check boxes tagged with numbers,
 * and also edits end-of-line load thresholds and a pilot tone level. Check boxes tagged 100–199
 * show the actual state, 200–299 show the raw state flags and 300–399 show the invert flags, each
 * offset being a bit number. The owner pushes device state in through setStateFlags, and check box
 * clicks change one bit in that stored struct before it is sent to the native library through
 * fnPtrCommand. Threshold and level edits are parsed, clamped and then reported upward as bubbling
 * routed events, which are muted while enable_events is false.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Media;
using System.Windows.Controls;
using System.Collections.Generic;
using System.Linq;
using QuasaRel;
using System.Globalization;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for SupervisionChannelSection.xaml
    /// </summary>
    public partial class SupervisionChannelSection : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Lowest pilot tone level; the up/down handlers also use it as the step size, so each
        /// click moves the level by 0.1.
        /// </summary>
        const float PILOTGENMINLEVEL = 0.1f;
        const float PILOTGENMAXLEVEL = 20.0f;

        /// <summary>
        /// Both overloads bind to the same native entry point and differ only in the struct passed
        /// by reference; in this file the two Int32 arguments are always 0.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI", EntryPoint = "fnPtrCommand")]
        static extern int fnPtrCommand(Int64 h, CMD cmd, Int32 c, Int32 idx, ref MSTATEFLAGS_DATA data);
        [DllImport("TGXRemoteAmpsUI", EntryPoint = "fnPtrCommand")]
        static extern int fnPtrCommand(Int64 h, CMD cmd, Int32 c, Int32 idx, ref MINVERTFLAGS data);

        /// <summary>
        /// Holds the last state given to setStateFlags, with flags for every channel, and the click
        /// handlers edit it in place; detect_Click sends the whole struct, so other channels' flags
        /// go out as last received.
        /// </summary>
        MSTATEFLAGS_DATA data_ = new MSTATEFLAGS_DATA();
        /// <summary>
        /// Grid row numbers that setAdvanced always gives a height of 20; AddIpxEntries appends
        /// rows 8–10.
        /// </summary>
        List<int> stdflags = new List<int>();
        /// <summary>
        /// Grid row numbers that get a height of 20 only when setAdvanced is called with true.
        /// </summary>
        List<int> advflags = new List<int>();

        /// <summary>
        /// Last accepted thresholds: min and max bound each other when clamping, and they are the
        /// values restored when input can't be parsed.
        /// </summary>
        MLOADRANGE loadrange;
        /// <summary>
        /// Its hdev is passed to every native call, so this must be set before any detect or invert
        /// click.
        /// </summary>
        public DEVICE globaldevicedata;

        float pilotgenlevel = PILOTGENMINLEVEL;

        /// <summary>
        /// Starts false, so nothing is raised while the constructor fills in the initial level
        /// text.
        /// </summary>
        bool enable_events;

        public SupervisionChannelSection()
        {
            InitializeComponent();

            stdflags.Add(1);
            stdflags.Add(3);
            stdflags.Add(4);
            stdflags.Add(5);
            stdflags.Add(6);
            stdflags.Add(7);

            advflags.Add(2);

            // Shows the starting level as "0.1 V".
            pilotgenlevelvalue(pilotgenlevel);
            enable_events = true;
        }

        public string Title
        {
            set
            {
                title.Content = value;
            }
            get
            {
                return title.Content.ToString();
            }
        }
 
        private void detect_Click(object sender, RoutedEventArgs e)
        {
            CheckBox chkbox = sender as CheckBox;
            // The control's own Tag must hold the channel number, which indexes the per-channel
            // raw state flags.
            int chn = int.Parse(Tag.ToString());
            int idx = int.Parse(chkbox.Tag.ToString());
            //values >= 200 are part of data_.stateflags
            if (idx >= 200 && idx < 200 + 100)
            {
                // Example: tag 205 passes the range check and gives bit 5 of this channel's raw
                // flags.
                int bitofs = idx % 100;
                BIT.setonebit(ref data_.stateflags.chn[chn].chn, bitofs, chkbox.IsChecked == true);
                fnPtrCommand(globaldevicedata.hdev, CMD.STATEFLAGS_DATA, 0, 0, ref data_);
            }
        }

        private void invert_Click(object sender, RoutedEventArgs e)
        {
            CheckBox chkbox = sender as CheckBox;
            // Example: tag 312 gives bit 12; tags outside 300–399 do nothing. The invert bits are
            // not indexed by channel here.
            int bitofs = int.Parse(chkbox.Tag.ToString()) - 300;
            if (bitofs >= 0 && bitofs < 100)
            {
                BIT.setonebit(ref data_.invstateflags.chn, bitofs, chkbox.IsChecked == true);

                fnPtrCommand(globaldevicedata.hdev, CMD.STFLAGINVERT, 0, 0, ref data_.invstateflags);
            }
        }

        private void logging_Click(object sender, RoutedEventArgs e)
        {
            
        }

        public bool Online { get; set; }

        /// <summary>
        /// Scans only the direct visual children of the element, not nested ones, and returns the
        /// first check box whose Tag text equals tag, or null if none does.
        /// </summary>
        static System.Windows.Controls.CheckBox FindCheckBox(DependencyObject window, string tag)
        {
            int i, len;

            len = VisualTreeHelper.GetChildrenCount(window);
            for (i = 0; i < len; i++)
            {
                System.Windows.Controls.CheckBox chkbox = VisualTreeHelper.GetChild(window, i) as System.Windows.Controls.CheckBox;
                if (chkbox != null && chkbox.Tag != null && chkbox.Tag.ToString() == tag)
                {
                    return chkbox;
                }
            }

            return null;
        }

        public void setOnline(bool online)
        {
            // Styles are reapplied only when the state really changes.
            if (Online != online)
            {
                Online = online;

                int i, len;
                len = VisualTreeHelper.GetChildrenCount(grid);
                for (i = 0; i < len; i++)
                {
                    System.Windows.Controls.CheckBox chkbox = VisualTreeHelper.GetChild(grid, i) as System.Windows.Controls.CheckBox;
                    if (chkbox != null)
                    {
                        // Every check box that is a direct child of grid needs a numeric Tag here,
                        // or int.Parse throws.
                        int chkboxnum = int.Parse(chkbox.Tag.ToString());
                        // Only the actual-state boxes (tags below 200) switch between the lit and
                        // offline styles; the raw and invert boxes keep their style.
                        if (chkboxnum < 200)
                            chkbox.Style = this.FindResource(online ? "RedGreenLedCheckBoxStyle" : "OfflineLedCheckBoxStyle") as Style;
                    }
                }
            }
        }

        public void setStateFlags(ref MSTATEFLAGS_DATA data)
        {
            System.Windows.Controls.CheckBox chkbox;

            // Stored so later clicks edit and send this state rather than an older one.
            data_ = data;
            int chn = int.Parse(Tag.ToString());

            // Covers bits 0–55; for each bit it looks up the boxes tagged 100+i, 200+i and 300+i
            // and skips any that are missing.
            for (int i = 0; i < 56; i++)
            {
                //calculate actual state
                chkbox = FindCheckBox(grid, (100 + i).ToString());
                if (chkbox != null)
                {
                    // The inversion is shown only while online. Example: invert bit 3 set, actual
                    // bit 3 set and Online true leaves box 103 unchecked, while offline it is
                    // checked.
                    if (BIT.getonebit(ref data.invstateflags.chn, i) && Online)
                        chkbox.IsChecked = !BIT.getonebit(ref data.actualstateflags.chn[chn].chn, i);
                    else
                        chkbox.IsChecked = BIT.getonebit(ref data.actualstateflags.chn[chn].chn, i);
                }

                //raw state
                chkbox = FindCheckBox(grid, (200 + i).ToString());
                if (chkbox != null)
                    chkbox.IsChecked = BIT.getonebit(ref data.stateflags.chn[chn].chn, i);

                chkbox = FindCheckBox(grid, (300 + i).ToString());
                if (chkbox != null)
                    chkbox.IsChecked = BIT.getonebit(ref data.invstateflags.chn, i);
            }

        }

        public void setAdvanced(bool value)
        {
            // Height 0 collapses a row and height 20 makes it visible, whatever the variable names
            // say.
            GridLength showrow = new GridLength(0);
            GridLength hiderow = new GridLength(20);

            // Row 0 is never touched. Rows in stdflags are visible, rows in advflags are visible
            // only when value is true, and every other row up to 31 collapses.
            for (int i = 1; i < 32; i++)
            {
                if (stdflags.IndexOf(i) != -1)
                {
                    grid.RowDefinitions.ElementAt(i).Height = hiderow;
                }
                else if (value && (advflags.IndexOf(i) != -1))
                {
                    grid.RowDefinitions.ElementAt(i).Height = hiderow;
                }
                else
                {
                    grid.RowDefinitions.ElementAt(i).Height = showrow;
                }
            }
        }

        /// <summary>
        /// Makes rows 8–10 visible at once and also keeps them visible in later setAdvanced calls.
        /// Calling it twice adds duplicates to stdflags, which IndexOf tolerates.
        /// </summary>
        public void AddIpxEntries()
        {
            stdflags.Add(8);
            stdflags.Add(9);
            stdflags.Add(10);
            GridLength hiderow = new GridLength(20);
            grid.RowDefinitions.ElementAt(8).Height = hiderow;
            grid.RowDefinitions.ElementAt(9).Height = hiderow;
            grid.RowDefinitions.ElementAt(10).Height = hiderow;
        }

        public void SetPilottoneEnable(bool enable)
        {
            // While the flag is false, any raise method called as a side effect sends nothing, so
            // pushing device values in is not echoed back as a user edit.
            enable_events = false;
            pilotgenenablectrl.IsChecked = enable;
            enable_events = true;
        }

        public void SetPilottoneLevel(float level)
        {
            enable_events = false;
            pilotgenlevelvalue(level);
            enable_events = true;
        }

        public void SetEolthresholds(MLOADRANGE value)
        {
            // Both assignments set true, so events stay enabled while the thresholds are written;
            // the two value setters only update fields and text and do not raise anything
            // themselves.
            enable_events = true;
            hithreshvalue(value.max);
            lothreshvalue(value.min);
            enable_events = true;
        }

        private void hithreshvalue(float value)
        {
            loadrange.max = value;
            // "F00" rounds to a whole number, for example 150 gives "150 Ohm".
            string s = loadrange.max.ToString("F00", CultureInfo.InvariantCulture);
            hithreshctrl.Text = s + " Ohm";
        }

        private void pilotgenlevelvalue(float value)
        {
            pilotgenlevel = value;
            // "F01" keeps one decimal, for example 5 gives "5.0 V".
            string s = pilotgenlevel.ToString("F01", CultureInfo.InvariantCulture);
            pilotgenlevelctrl.Text = s + " V";
        }

        private void lothreshvalue(float value)
        {
            loadrange.min = value;
            string s = loadrange.min.ToString("F00", CultureInfo.InvariantCulture);
            lothreshctrl.Text = s + " Ohm";
        }

        /// <summary>
        /// Builds a numeric string from s by keeping digits, dots, commas turned into dots, and
        /// minus signs, skipping spaces and stopping at the first other character. Example: "12,5
        /// V" gives "12.5" and 12.5; "1 000 Ohm" gives "1000". An empty or unparsable result, such
        /// as "1,000.5" becoming "1.000.5", returns false.
        /// </summary>
        private bool GetFloatFromString(ref string s, out float fval)
        {
            fval = 0;
            string ss = "";
            foreach (char c in s)
            {
                if ((c >= '0' && c <= '9') || (c == '.') || (c == ',') || (c == '-'))
                {
                    //make sure dots are dots and commas are dots
                    //1°C, 1,0°C, -1.0°C 
                    if (c == ',')
                        ss += '.';
                    else
                        ss += c;
                }
                else if (c != ' ')
                {
                    //spaces are skipped, anything else ends the number
                    break;
                }
            }
            return float.TryParse(ss, NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent,
                CultureInfo.InvariantCulture, out fval);
        }

        private void lothresh_ValueUp(object sender, RoutedEventArgs e)
        {
            UpDownControl updown = sender as UpDownControl;
            string s = updown.Text;
            float fval;
            if (GetFloatFromString(ref s, out fval))
            {
                // Steps by 1 and then clamps to the range from 1 up to the current high threshold.
                // Example: "100 Ohm" with max 100 gives 101 and is clamped to 100.
                fval = fval + 1;
                if (fval > loadrange.max)
                    fval = loadrange.max;
                else if (fval < 1)
                    fval = 1;

                lothreshvalue(fval);
                // The event carries both thresholds, not only the one that changed.
                RaiseLoadrangeParameterEvent();
            }
            else
                lothreshvalue(loadrange.min);    //reset to last good value
        }

        private void lothresh_ValueDown(object sender, RoutedEventArgs e)
        {
            UpDownControl updown = sender as UpDownControl;
            string s = updown.Text;
            float fval;
            if (GetFloatFromString(ref s, out fval))
            {
                // Same clamping as the up step: "1 Ohm" gives 0, which is raised back to 1.
                fval = fval - 1;
                if (fval > loadrange.max)
                    fval = loadrange.max;
                else if (fval < 1)
                    fval = 1;

                lothreshvalue(fval);
                RaiseLoadrangeParameterEvent();
            }
            else
                lothreshvalue(loadrange.min);    //reset to last good value
        }

        private void lothresh_ValueChanged(object sender, RoutedEventArgs e)
        {
            UpDownControl updown = sender as UpDownControl;
            string s = updown.Text;
            float fval;
            if (GetFloatFromString(ref s, out fval))
            {
                // Typed values are clamped without a step; the max check runs first, so a value
                // above max is never checked against 1.
                if (fval > loadrange.max)
                    fval = loadrange.max;
                else if (fval < 1)
                    fval = 1;

                lothreshvalue(fval);
                RaiseLoadrangeParameterEvent();
            }
            else
                lothreshvalue(loadrange.min);    //reset to last good value
        }

        private void lothresh_ValueCancelled(object sender, RoutedEventArgs e)
        {
            // Drops the edit by putting the stored low threshold back into the text; no event is
            // raised.
            lothreshvalue(loadrange.min);    //reset to last good value
        }

        private void hithresh_ValueUp(object sender, RoutedEventArgs e)
        {
            UpDownControl updown = sender as UpDownControl;
            string s = updown.Text;
            float fval;
            if (GetFloatFromString(ref s, out fval))
            {
                // The high threshold stays between the current low threshold and 10000. Example:
                // "9999.6 Ohm" gives 10000.6 and is clamped to 10000.
                fval = fval + 1;
                if (fval < loadrange.min)
                    fval = loadrange.min;
                else if (fval > 10000)
                    fval = 10000;

                hithreshvalue(fval);
                RaiseLoadrangeParameterEvent();
            }
            else
                hithreshvalue(loadrange.max);    //reset to last good value    
        }

        private void hithresh_ValueDown(object sender, RoutedEventArgs e)
        {
            UpDownControl updown = sender as UpDownControl;
            string s = updown.Text;
            float fval;
            if (GetFloatFromString(ref s, out fval))
            {
                fval = fval - 1;
                if (fval < loadrange.min)
                    fval = loadrange.min;
                else if (fval > 10000)
                    fval = 10000;

                hithreshvalue(fval);
                RaiseLoadrangeParameterEvent();
            }
            else
                hithreshvalue(loadrange.max);    //reset to last good value
        }

        private void hithresh_ValueChanged(object sender, RoutedEventArgs e)
        {
            UpDownControl updown = sender as UpDownControl;
            string s = updown.Text;
            float fval;
            if (GetFloatFromString(ref s, out fval))
            {
                // Typed values are clamped to the range from the current low threshold to 10000
                // before being stored and reported.
                if (fval < loadrange.min)
                    fval = loadrange.min;
                else if (fval > 10000)
                    fval = 10000;

                hithreshvalue(fval);
                RaiseLoadrangeParameterEvent();
            }
            else
                hithreshvalue(loadrange.max);    //reset to last good value
        }

        private void hithresh_ValueCancelled(object sender, RoutedEventArgs e)
        {
            // Drops the edit by putting the stored high threshold back into the text; no event is
            // raised.
            hithreshvalue(loadrange.max);    //reset to last good value
        }

        private void pilotgenenable_Click(object sender, RoutedEventArgs e)
        {
            // The event carries the current check state together with the stored level.
            RaisePilotgeneratorenableParameterEvent();
        }

        private void pilotgenlevel_ValueUp(object sender, RoutedEventArgs e)
        {
            UpDownControl updown = sender as UpDownControl;
            string s = updown.Text;
            float fval;
            if (GetFloatFromString(ref s, out fval))
            {
                // Steps by 0.1 and clamps to 0.1–20. Example: "19.95 V" gives 20.05 and is clamped
                // to 20.
                fval = fval + PILOTGENMINLEVEL;
                if (fval < PILOTGENMINLEVEL)
                    fval = PILOTGENMINLEVEL;
                else if (fval > PILOTGENMAXLEVEL)
                    fval = PILOTGENMAXLEVEL;

                pilotgenlevelvalue(fval);
                // Level changes raise the same event as the enable box, so handlers always get
                // both values.
                RaisePilotgeneratorenableParameterEvent();
            }
            else
                pilotgenlevelvalue(pilotgenlevel);    //reset to last good value
        }

        private void pilotgenlevel_ValueDown(object sender, RoutedEventArgs e)
        {
            UpDownControl updown = sender as UpDownControl;
            string s = updown.Text;
            float fval;
            if (GetFloatFromString(ref s, out fval))
            {
                // Example: "0.1 V" steps to 0.0 and is raised back to the minimum of 0.1.
                fval = fval - PILOTGENMINLEVEL;
                if (fval < PILOTGENMINLEVEL)
                    fval = PILOTGENMINLEVEL;
                else if (fval > PILOTGENMAXLEVEL)
                    fval = PILOTGENMAXLEVEL;

                pilotgenlevelvalue(fval);
                RaisePilotgeneratorenableParameterEvent();
            }
            else
                pilotgenlevelvalue(pilotgenlevel);    //reset to last good value
        }

        private void pilotgenlevel_ValueChanged(object sender, RoutedEventArgs e)
        {
            UpDownControl updown = sender as UpDownControl;
            string s = updown.Text;
            float fval;
            if (GetFloatFromString(ref s, out fval))
            {
                // Typed levels are clamped to 0.1–20 before being stored and reported.
                if (fval < PILOTGENMINLEVEL)
                    fval = PILOTGENMINLEVEL;
                else if (fval > PILOTGENMAXLEVEL)
                    fval = PILOTGENMAXLEVEL;

                pilotgenlevelvalue(fval);
                RaisePilotgeneratorenableParameterEvent();
            }
            else
                pilotgenlevelvalue(pilotgenlevel);    //reset to last good value
        }

        private void pilotgenlevel_ValueCancelled(object sender, RoutedEventArgs e)
        {
            // Drops the edit by putting the last accepted level back into the text.
            pilotgenlevelvalue(pilotgenlevel);    //reset to last good value
        }        
        
        /// <summary>
        /// Bubble routing lets a parent element handle the event for any of its sections; handlers
        /// should cast the arguments to EOLLoadrangeParameterEventArgs.
        /// </summary>
        public static RoutedEvent EOLLoadrangeParameterEvent = EventManager.RegisterRoutedEvent("EOLLoadrangeParameterEvent", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(SupervisionChannelSection));
        public event RoutedEventHandler EOLLoadrangeParameter
        {
            add { AddHandler(EOLLoadrangeParameterEvent, value); }
            remove { RemoveHandler(EOLLoadrangeParameterEvent, value); }
        }
        //- notify whoever wants to know that a value has change on the controls
        void RaiseLoadrangeParameterEvent()
        {
            // Silent while enable_events is false, which SetPilottoneEnable and SetPilottoneLevel
            // use during updates made in code.
            if (enable_events)
            {
                EOLLoadrangeParameterEventArgs evtargs = new EOLLoadrangeParameterEventArgs(EOLLoadrangeParameterEvent);
                evtargs.loadrange = loadrange;
                this.RaiseEvent(evtargs);
            }
        }


        /// <summary>
        /// Raised both for enable box clicks and for level changes; handlers should cast the
        /// arguments to PilotgeneratorenableParameterEventArgs.
        /// </summary>
        public static RoutedEvent PilotgeneratorenableParameterEvent = EventManager.RegisterRoutedEvent("PilotgeneratorenableParameterEvent", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(SupervisionChannelSection));
        public event RoutedEventHandler PilotgeneratorenableParameter
        {
            add { AddHandler(PilotgeneratorenableParameterEvent, value); }
            remove { RemoveHandler(PilotgeneratorenableParameterEvent, value); }
        }
        //- notify whoever wants to know that a value has change on the controls
        void RaisePilotgeneratorenableParameterEvent()
        {
            if (enable_events)
            {
                PilotgeneratorenableParameterEventArgs evtargs = new PilotgeneratorenableParameterEventArgs(PilotgeneratorenableParameterEvent);
                // The enable flag is true only when the box is checked, so an indeterminate or
                // null state counts as disabled.
                evtargs.enable = pilotgenenablectrl.IsChecked == true;
                evtargs.pilotgenlevel = pilotgenlevel;
                this.RaiseEvent(evtargs);
            }
        }
    }

    /// <summary>
    /// Carries the low and high thresholds as they were when the event was raised.
    /// </summary>
    public class EOLLoadrangeParameterEventArgs : System.Windows.RoutedEventArgs
    {
        public MLOADRANGE loadrange;

        public EOLLoadrangeParameterEventArgs(RoutedEvent e)
            : base(e)
        {
        }
    }

    /// <summary>
    /// Carries the pilot tone enable state and level together, so every event gives the full
    /// setting.
    /// </summary>
    public class PilotgeneratorenableParameterEventArgs : System.Windows.RoutedEventArgs
    {
        public bool enable;
        public float pilotgenlevel;

        public PilotgeneratorenableParameterEventArgs(RoutedEvent e)
            : base(e)
        {
        }
    }
}
