/*
 * WPF user control that shows the measured voltage, current and resulting load of one channel. It
 * lets the user edit resistance thresholds and a frequency sweep (start, stop, generator level),
 * and reports every accepted edit as a bubbling routed event. Edited text is parsed by the two
 * string helpers, clamped, and written back through the formatting setters into the sweep and
 * loadrange fields before the matching event is raised. Public setters used by the host clear
 * enable_events around their updates so programmatic changes raise nothing. SetLoadMinMax draws a
 * fail bar, an ok bar and a pin by shifting margins relative to the loadokbkgnd and loadfailbkgnd
 * elements.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Input;
using System.Windows.Media.Animation;
using QuasaRel;
using System.Globalization;

namespace DSPControllerUI
{
	public partial class LoadControl : UserControl
	{
        #region Constants

        /// <summary>
        /// Used as the hertz-per-kilohertz factor: frequencies that are a whole multiple of it are
        /// shown in kHz, and the up/down handlers step by it when the value is such a multiple
        /// above it.
        /// </summary>
        private const Int32 MAXLOADRANGEVALUE = 1000;

        #endregion

        #region Class Fields

        /// <summary>
        /// Last accepted sweep settings; cancelled or unparsable frequency edits restore the text
        /// from here, and the start button sends it with the LoadParameter event.
        /// </summary>
        private MSWEEPMEASUREREQUEST sweep;
        /// <summary>
        /// User thresholds in ohms; the threshold handlers clamp each bound against the other
        /// through it, and SetLoadMinMax maps every measurement against it.
        /// </summary>
        private MLOADRANGE loadrange;
        /// <summary>
        /// Lowest and highest load from the last SetLoadMinMax call, kept for the bar layout and
        /// the tooltip.
        /// </summary>
        private MLOADRANGE loadmeas;
        /// <summary>
        /// Last measured load from SetLoadMinMax; positions the pin and appears in the tooltip.
        /// </summary>
        private float load;
        /// <summary>
        /// While false, every Raise method returns without raising anything. It stays false until
        /// the last line of the constructor, so start-up setup raises no events.
        /// </summary>
        private bool enable_events;

        #endregion

        #region Class Events

        /// <summary>
        /// Each Raise method creates its own args type, so a handler must cast the RoutedEventArgs
        /// to read the payload. This one carries the sweep settings, a step count and a start flag.
        /// </summary>
        public static RoutedEvent LoadParameterEvent =
               EventManager.RegisterRoutedEvent("LoadParameter", RoutingStrategy.Bubble,
               typeof(RoutedEventHandler), typeof(LoadControl));
        public event RoutedEventHandler LoadParameter
        {
            add { AddHandler(LoadParameterEvent, value); }
            remove { RemoveHandler(LoadParameterEvent, value); }
        }

        /// <summary>
        /// Carries the current loadrange after the user changes either threshold.
        /// </summary>
        public static RoutedEvent LoadrangeParameterEvent =
               EventManager.RegisterRoutedEvent("LoadrangeParameter", RoutingStrategy.Bubble,
               typeof(RoutedEventHandler), typeof(LoadControl));
        public event RoutedEventHandler LoadrangeParameter
        {
            add { AddHandler(LoadrangeParameterEvent, value); }
            remove { RemoveHandler(LoadrangeParameterEvent, value); }
        }

        /// <summary>
        /// Raised by a mouse press on the reset element; it reuses the load-range args type and
        /// carries the current thresholds.
        /// </summary>
        public static RoutedEvent ResetLoadmeasParameterEvent =
               EventManager.RegisterRoutedEvent("ResetLoadmeasParameter", RoutingStrategy.Bubble,
               typeof(RoutedEventHandler), typeof(LoadControl));
        public event RoutedEventHandler ResetLoadmeasParameter
        {
            add { AddHandler(ResetLoadmeasParameterEvent, value); }
            remove { RemoveHandler(ResetLoadmeasParameterEvent, value); }
        }

        /// <summary>
        /// Carries the generator level as an integer (10, 0 or -10) after the selection changes.
        /// </summary>
        public static RoutedEvent GainLevelEvent =
               EventManager.RegisterRoutedEvent("GainLevel", RoutingStrategy.Bubble,
               typeof(RoutedEventHandler), typeof(LoadControl));
        public event RoutedEventHandler GainLevel
        {
            add { AddHandler(GainLevelEvent, value); }
            remove { RemoveHandler(GainLevelEvent, value); }
        }

        /// <summary>
        /// Start and stop events carry the clamped frequency in hertz after an edit.
        /// </summary>
        public static RoutedEvent StartFreqEvent =
               EventManager.RegisterRoutedEvent("StartFreq", RoutingStrategy.Bubble,
               typeof(RoutedEventHandler), typeof(LoadControl));
        public event RoutedEventHandler StartFreq
        {
            add { AddHandler(StartFreqEvent, value); }
            remove { RemoveHandler(StartFreqEvent, value); }
        }

        public static RoutedEvent StopFreqEvent =
               EventManager.RegisterRoutedEvent("StopFreq", RoutingStrategy.Bubble,
               typeof(RoutedEventHandler), typeof(LoadControl));
        public event RoutedEventHandler StopFreq
        {
            add { AddHandler(StopFreqEvent, value); }
            remove { RemoveHandler(StopFreqEvent, value); }
        }

        #endregion

        #region Class Properties

        public String Caption
        {
            get { return (string)GetValue(CaptionProperty); }
            set { SetValue(CaptionProperty, value); }
        }

        /// <summary>
        /// Changes run through ChangeCaption, which copies the new text into the channel label.
        /// </summary>
        public static readonly DependencyProperty CaptionProperty = DependencyProperty.Register("Caption", typeof(String),
            typeof(LoadControl), new FrameworkPropertyMetadata(new PropertyChangedCallback(LoadControl.ChangeCaption)));

        #endregion

        #region Parsing Helpers

        /// <summary>
        /// Scans the text up to the first character it cannot use, so units after the number are
        /// ignored. "2.5 kHz" collects "2.5", skips the space, sees 'k', multiplies by 1000 and
        /// returns 2500. Empty or non-numeric text fails the parse and returns false with ival 0.
        /// The string is only read.
        /// </summary>
        private bool GetFreqFromString(ref String s, out Int32 ival)
        {
            ival = 0;
            Int32 hz = 0; Int32 decimalfound = 0; String fval = "";
            foreach (char c in s)
            {
                // A comma is stored as a point so that "1,5k" parses as 1.5 under the invariant
                // culture and gives 1500.
                if (c >= '0' && c <= '9' || c =='.' || c==',')
                {
                    if(c==',')
                        fval = fval + '.';
                    else
                        fval = fval + c;
                }
                else if (c == '.' || c==',')
                {
                    if (decimalfound == 0)
                    {
                        fval = fval + ".";
                        decimalfound = 1;
                    }
                    else
                        break;
                }
                else if (c == 'k' || c == 'K')
                {
                    // A 'k' or 'K' marks kilohertz and ends the scan, so nothing after it is read.
                    hz = 1;
                    break;
                }
                else if (c == ' ')
                    continue;
                else
                    break;
            }
            float fvalf = 0;
            if (float.TryParse(fval, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out fvalf))
            {
                if (hz == 1)
                    fvalf *= 1000;

                // Rounds half up; the value is never negative because '-' is never collected.
                ival = (Int32)(fvalf + 0.5);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Like the frequency parser but keeps '-' and has no kilo suffix: "300 Ohm" stops at 'O'
        /// and yields 300. Used for the ohm thresholds.
        /// </summary>
        private bool GetGainFromString(ref String s, out float fval)
        {
            fval = 0;
            String fvals = "";
            foreach (char c in s)
            {
                if (c >= '0' && c <= '9' || c =='.' || c==',' || c=='-')
                {
                    if(c==',')
                        fvals = fvals + '.';
                    else
                        fvals = fvals + c;
                }
                else if (c == ' ')
                    continue;
                else
                    break;
            }
            // Returns false with fval 0 when nothing numeric was collected.
            return float.TryParse(fvals, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out fval);
        }

        #endregion

        #region Class Constructors

        /// <summary>
        /// Sets defaults of 1 to 300 Ohm, a 20 Hz to 20 kHz sweep and level 0. All of this runs
        /// with events off because enable_events is still false.
        /// </summary>
        public LoadControl()
        {
            InitializeComponent();

            SetLoadValues(0, 0);
            float l=1;
            String ls = l.ToString(l > 10000000 ? "E" : "F00", CultureInfo.InvariantCulture) + " Ohm";
            lowthresh.Text=ls;
            float h=300;
            highthresh.Text = ls = h.ToString(h > 10000000 ? "E" : "F00", CultureInfo.InvariantCulture) + " Ohm";
            loadrange.min = l;
            loadrange.max = h;
            // Runs after loadrange is set, because the bar layout reads the thresholds.
            SetLoadMinMax(0, 0, 0);
            sweepstartfreq(20);
            sweepstopfreq(20000);

            SetGenValue(0);

            enable_events = true;
        }

		#endregion

		private void UserControl_Loaded(object sender, RoutedEventArgs e)
		{
		}

        #region Class Methods

        //DependencyProperty Delegate method for handling Caption Property
        public static void ChangeCaption(DependencyObject source, DependencyPropertyChangedEventArgs e)
        {
            (source as LoadControl).UpdateCaption(e.NewValue.ToString());
        }

        //Helper function to actually update Caption property
        private void UpdateCaption(string caption)
        {
            // WPF runs the change callback only when the value actually changes, so assigning the
            // value the property already holds does not recurse.
            Caption = caption;
            this.channellabel.Content = Caption;
        }

        /// <summary>
        /// Stores the unrounded value, then shows whole kilohertz as kHz: 20000 gives "20 kHz",
        /// 1500 gives "1500 Hz", and 0 gives "0 kHz" because 0 is also a multiple.
        /// </summary>
        private void sweepstopfreq(float fval)
        {
            Int32 ival = (Int32)(fval+0.5);
            sweep.sweepstop = fval;
            Int32 hz = 0;
            if (ival % MAXLOADRANGEVALUE == 0)
            {
                ival /= MAXLOADRANGEVALUE;
                hz = 1;
            }
            String s = ival.ToString(CultureInfo.InvariantCulture);
            if (hz == 1)
                s = s + " kHz";
            else
                s = s + " Hz";
            sweepstop.Text = s;
        }

        /// <summary>
        /// Same formatting as the stop setter, applied to the start field and sweep.sweepstart.
        /// </summary>
        private void sweepstartfreq(float fval)
        {
            Int32 ival = (Int32)(fval + 0.5);
            sweep.sweepstart = fval;
            Int32 hz = 0;
            if (ival % MAXLOADRANGEVALUE == 0)
            {
                ival /= MAXLOADRANGEVALUE;
                hz = 1;
            }
            String s = ival.ToString(CultureInfo.InvariantCulture);
            if (hz == 1)
                s = s + " kHz";
            else
                s = s + " Hz";
            sweepstart.Text = s;
        }

        /// <summary>
        /// Steps down by a kilohertz when the value sits on a whole kHz above 1000, otherwise by
        /// one hertz. 5000 becomes 4000 ("4 kHz"), 1000 becomes 999 ("999 Hz"), and 20 becomes 19,
        /// which is clamped back to 20.
        /// </summary>
        private void sweepstopfreq_ValueDown(object sender, RoutedEventArgs e)
        {
            Int32 ival;
            String s=sweepstop.Text;
            if (GetFreqFromString(ref s, out ival))
            {
                if(ival % MAXLOADRANGEVALUE==0 && ival>MAXLOADRANGEVALUE)
                    ival-= MAXLOADRANGEVALUE;
                else
                    ival--;

                // Start and stop are each clamped to 20..20000 Hz on their own; neither bound is
                // checked against the other.
                if (ival < 20)
                    ival = 20;
                else if (ival > 20000)
                    ival = 20000;

                sweepstopfreq(ival);
                if (enable_events)
                {
                    RaiseStopfreqEvent(ival);
                }
            }
            else
                sweepstop.Text=s;
        }

        /// <summary>
        /// Mirror of the stop down-handler for the start frequency.
        /// </summary>
        private void sweepstartfreq_ValueDown(object sender, RoutedEventArgs e)
        {
            Int32 ival;
            String s = sweepstart.Text;
            if (GetFreqFromString(ref s, out ival))
            {
                if (ival % MAXLOADRANGEVALUE == 0 && ival > MAXLOADRANGEVALUE)
                    ival -= MAXLOADRANGEVALUE;
                else
                    ival--;

                if (ival < 20)
                    ival = 20;
                else if (ival > 20000)
                    ival = 20000;

                sweepstartfreq(ival);
                if (enable_events)
                {
                    RaiseStartfreqEvent(ival);
                }
            }
            else
                sweepstart.Text = s;
        }

        /// <summary>
        /// Steps up by a kilohertz only above 1000: 2000 becomes 3000, 1000 becomes 1001 ("1001
        /// Hz"), and 20000 becomes 21000, which is clamped to 20000.
        /// </summary>
        private void sweepstopfreq_ValueUp(object sender, RoutedEventArgs e)
        {
            Int32 ival;
            String s = sweepstop.Text;
            if (GetFreqFromString(ref s, out ival))
            {
                if (ival % MAXLOADRANGEVALUE == 0 && ival > MAXLOADRANGEVALUE)
                    ival += MAXLOADRANGEVALUE;
                else
                    ival++;

                if (ival < 20)
                    ival = 20;
                else if (ival > 20000)
                    ival = 20000;

                sweepstopfreq(ival);
                if (enable_events)
                {
                    RaiseStopfreqEvent(ival);
                }
            }
            else
                sweepstop.Text = s;
        }

        /// <summary>
        /// Mirror of the stop up-handler for the start frequency.
        /// </summary>
        private void sweepstartfreq_ValueUp(object sender, RoutedEventArgs e)
        {
            Int32 ival;
            String s = sweepstart.Text;
            if (GetFreqFromString(ref s, out ival))
            {
                if (ival % MAXLOADRANGEVALUE == 0 && ival > MAXLOADRANGEVALUE)
                    ival += MAXLOADRANGEVALUE;
                else
                    ival++;

                if (ival < 20)
                    ival = 20;
                else if (ival > 20000)
                    ival = 20000;

                sweepstartfreq(ival);
                if (enable_events)
                {
                    RaiseStartfreqEvent(ival);
                }
            }
            else
                sweepstart.Text = s;
        }

        /// <summary>
        /// Re-parses typed text; "2,5k" becomes 2500 and is shown as "2500 Hz". Text that cannot be
        /// parsed is replaced by the last accepted stop value.
        /// </summary>
        private void sweepstopfreq_ValueChanged(object sender, RoutedEventArgs e)
        {
            Int32 ival;
            String s = sweepstop.Text;
            if (GetFreqFromString(ref s, out ival))
            {
                if (ival < 20)
                    ival = 20;
                else if (ival > 20000)
                    ival = 20000;

                sweepstopfreq(ival);
                if (enable_events)
                {
                    RaiseStopfreqEvent(ival);
                }
            }
            else
                sweepstopfreq(sweep.sweepstop);
        }

        /// <summary>
        /// Mirror of the stop handler; unparsable text falls back to sweep.sweepstart.
        /// </summary>
        private void sweepstartfreq_ValueChanged(object sender, RoutedEventArgs e)
        {
            Int32 ival;
            String s = sweepstart.Text;
            if (GetFreqFromString(ref s, out ival))
            {
                if (ival < 20)
                    ival = 20;
                else if (ival > 20000)
                    ival = 20000;

                sweepstartfreq(ival);
                if (enable_events)
                {
                    RaiseStartfreqEvent(ival);
                }
            }
            else
                sweepstartfreq(sweep.sweepstart);
        }

        /// <summary>
        /// Cancel discards the typed text and shows the stored value again.
        /// </summary>
        private void sweepstopfreq_ValueCancelled(object sender, RoutedEventArgs e)
        {
            sweepstopfreq(sweep.sweepstop);
        }

        private void sweepstartfreq_ValueCancelled(object sender, RoutedEventArgs e)
        {
            sweepstartfreq(sweep.sweepstart);
        }

        /// <summary>
        /// Maps a level to a list index: 10 to 0, 0 to 1, -10 to 2, and any other value to 1 (level
        /// 0). GetLevelFromIndex is the inverse.
        /// </summary>
        public void SetGenValue(Int32 value)
        {
            // Changing SelectedIndex fires genvalue_SelectionChanged, whose GainLevel event is
            // suppressed by this flag.
            enable_events = false;
            switch(value)
            {
                case 10:
                    genvalue.SelectedIndex = 0;
                    break;
                case 0:
                    genvalue.SelectedIndex = 1;
                    break;
                case -10:
                    genvalue.SelectedIndex = 2;
                    break;
                default:
                    genvalue.SelectedIndex = 1;
                    break;
            }
            // Events are always re-enabled on return, whatever the flag was before the call.
            enable_events = true;
        }

        public void setSweepconfigLevel(Single val)
        {
            enable_events = false;
            // The cast truncates, so 9.9 becomes 9, falls to the default case and selects level 0.
            SetGenValue((Int32)val);
            enable_events = true;
        }

        public void setSweepconfigStartfreq(Single val)
        {
            enable_events = false;
            sweepstartfreq(val);
            enable_events = true;
        }

        public void setSweepconfigStopfreq(Single val)
        {
            enable_events = false;
            sweepstopfreq(val);
            enable_events = true;
        }

        /// <summary>
        /// Shows volts and amps with one decimal, and the load as their quotient: u=10, i=2 gives
        /// "5.0 Ohm". A zero current shows "-".
        /// </summary>
        public void SetLoadValues(Single u, Single i)
        {
            String s=u.ToString("F01", CultureInfo.InvariantCulture)+" V";
            uvalue.Content = s;
            s = i.ToString("F01", CultureInfo.InvariantCulture) + " A";
            ivalue.Content = s;
            if (i != 0)
            {
                s = (u / i).ToString("F01", CultureInfo.InvariantCulture) + " Ohm";
                loadvalue.Content = s;
            }
            else
                loadvalue.Content = "-";
        }

        /// <summary>
        /// Host-side update of the thresholds; it raises no event and does not check that lo is at
        /// most hi. Values above ten million are shown in exponent form, others with no decimals.
        /// </summary>
        public void SetLoadRange(Single lo, Single hi)
        {
            enable_events = false;
            String s = lo.ToString(lo > 10000000 ? "E" : "F00", CultureInfo.InvariantCulture) + " Ohm";
            lowthresh.Text = s;
            highthresh.Text = s = hi.ToString(hi > 10000000 ? "E" : "F00", CultureInfo.InvariantCulture) + " Ohm";
            loadrange.min = lo;
            loadrange.max = hi;
            enable_events = true;
        }

        /// <summary>
        /// Stores the measurement, then lays out three elements in order: the fail bar, the ok bar,
        /// and the pin. The pin starts from the ok bar's margins.
        /// </summary>
        public void SetLoadMinMax(Single z, Single lo, Single hi)
        {
            loadmeas.min = lo;
            loadmeas.max = hi;
            load = z;

            Thickness frame = loadfailbkgnd.Margin;

            double edge = 0;
            //We need to determine how much to stretch the bar.
            //Min:
            if (loadmeas.min < loadrange.min)
            {
                // A minimum below the low threshold moves the fail bar's left edge into the left
                // gap in proportion: with a gap of 20, min 0.5 and threshold 1, the edge moves 10.
                double range = loadokbkgnd.Margin.Left-loadfailbkgnd.Margin.Left;
                double scale = loadmeas.min / loadrange.min;
                edge = range * scale;
                frame.Left += edge;
            }
            else if (loadmeas.min > loadrange.max)
            {
                // Beyond the high threshold the overshoot is scaled by twice the threshold and
                // capped at 1. With a high threshold of 300, a minimum of 450 gives 0.25, and a
                // minimum of 900 or more gives the full 1.
                float mrange=(loadmeas.min - loadrange.max) / (2 * loadrange.max);
                if (mrange > 1)
                    mrange = 1;
                double rrange = loadokbkgnd.Margin.Right - loadfailbkgnd.Margin.Right;
                edge = rrange * mrange;
                frame.Left = edge + loadokbkgnd.Margin.Right + loadokbkgnd.ActualWidth;
            }
            else
                frame.Left = loadokbkgnd.Margin.Left;

            //Max:
            if (loadmeas.max > loadrange.max)
            {
                // Larger overshoot gives a smaller inset: with a high threshold of 300, a maximum
                // of 450 gives 0.75, and a maximum of 900 or more gives 0, which leaves the right
                // margin unchanged.
                float mrange = 1f-(loadmeas.max - loadrange.max) / (2 * loadrange.max);
                if (mrange < 0)
                    mrange = 0;
                double range = loadokbkgnd.Margin.Right - loadfailbkgnd.Margin.Right;
                double scale = mrange;
                edge = range * scale;
                frame.Right += edge;
            }
            else if (loadmeas.max < loadrange.min)
            {
                double range = loadokbkgnd.Margin.Left - loadfailbkgnd.Margin.Left;
                // A maximum below the low threshold pulls the right edge in; the closer the
                // maximum is to 0, the closer the scale gets to 1.
                double scale = (1 - loadmeas.max / loadrange.min);
                edge = range * scale;
                frame.Right = edge + loadokbkgnd.Margin.Right + loadokbkgnd.ActualWidth;
            }
            else
                frame.Right = loadokbkgnd.Margin.Right;

            //Overlap test
            double dx = Math.Abs(frame.Right-loadfailbkgnd.ActualWidth-frame.Left);
            // A gap strictly between 0 and 1 is widened: lowering both margins by 1 extends the
            // bar one unit on each side.
            if(dx<1 && dx>0)
            {
                frame.Left -= 1.0;
                frame.Right -= 1.0;
            }

            //Ensure minimum width
            dx = Math.Abs(frame.Left - loadfailbkgnd.ActualWidth - frame.Right);
            // The same widening is applied when the measured width check falls below one unit, so
            // the fail bar does not vanish.
            if(dx<1)
            {
                frame.Left -= 1.0;
                frame.Right -= 1.0;
            }

            loadfail.Margin = frame;

            // The ok bar starts from its background's margins and is narrowed to the measured span
            // inside the threshold range.
            frame = loadokbkgnd.Margin;

            if (loadmeas.max < loadrange.min)
            {
                frame.Right = loadokbkgnd.Margin.Right+loadokbkgnd.ActualWidth;
            }
            else if (loadmeas.max < loadrange.max && loadrange.max>loadrange.min)
            {
                // Right inset is the part of the width above the measured maximum. With thresholds
                // 100..300, a width of 200 and a maximum of 250, the inset is 200 × (1 − 0.75) =
                // 50.
                double dxi = loadokbkgnd.ActualWidth*(1.0-(loadmeas.max-loadrange.min)/(loadrange.max-loadrange.min));
                frame.Right = loadokbkgnd.Margin.Right + dxi;
            }

            if (loadmeas.min > loadrange.max)
            {
                frame.Left = loadokbkgnd.Margin.Left+loadokbkgnd.ActualWidth;
            }
            else if (loadmeas.min > loadrange.min && loadrange.max>loadrange.min)
            {
                // Left inset is the part of the width below the measured minimum. With the same
                // range, a minimum of 150 gives 50. The range check prevents a division by zero.
                double dxi = loadokbkgnd.ActualWidth*(loadmeas.min-loadrange.min)/(loadrange.max-loadrange.min);
                frame.Left = loadokbkgnd.Margin.Left + dxi;
            }

            loadok.Margin = frame;

            // Inside the left gap, the pin's offset is proportional to load divided by the low
            // threshold; the −2 shifts it left by two units.
            if (load < loadrange.min)
            {
                double range = loadokbkgnd.Margin.Left - loadfailbkgnd.Margin.Left;
                double dxp = range * (load / loadrange.min);
                frame.Left = dxp + loadfailbkgnd.Margin.Left-2;
                // Keeps the pin's left and right margins summing to 86, so moving one margin moves
                // the other the opposite way.
                frame.Right = (90.0 - frame.Left) - 4;
            }
            else if (load > loadrange.max)
            {
                // Uses the same capped overshoot scale as the bars; the pin reaches the far end
                // when the load is three times the high threshold.
                float mrange = (load - loadrange.max) / (2 * loadrange.max);
                if (mrange > 1)
                    mrange = 1;
                double range = loadokbkgnd.Margin.Right - loadfailbkgnd.Margin.Right;
                double scale = mrange;
                edge = range * scale;

                frame.Right = loadokbkgnd.Margin.Right-edge-2;
                frame.Left = (90.0 - frame.Right) - 4;
            }
            else if(loadrange.max > loadrange.min)
            {
                // Between the thresholds the pin sits proportionally across the ok background.
                // When the range is empty or inverted and neither outer branch applies, the pin
                // keeps the ok bar's margins.
                double range = loadokbkgnd.ActualWidth;
                double dxp = range * ((load - loadrange.min) / (loadrange.max - loadrange.min));
                frame.Left = loadokbkgnd.Margin.Left+dxp-2;
                frame.Right = (90.0 - frame.Left) - 4;
            }

            pin.Margin = frame;
        }

        /// <summary>
        /// Hidden, not collapsed, so the pin keeps its place in the layout.
        /// </summary>
        public void SetZValid(bool b)
        {
            pin.Visibility = (b ? Visibility.Visible : Visibility.Hidden);
        }

        /// <summary>
        /// The button caption is the only run state this control keeps. Starting disables all
        /// inputs except the button; stopping re-enables everything, including the button when it
        /// was disabled.
        /// </summary>
        public void SetRunning(bool running)
        {
			if (running && sweepstartbutton.Content.ToString() == "START TEST")
			{
				sweepstartbutton.Content = "STOP TEST";
				highthresh.IsEnabled = lowthresh.IsEnabled =
					sweepstart.IsEnabled = sweepstop.IsEnabled = genvalue.IsEnabled = false;
			}
			else if (!running)
			{
				// A disabled button also counts as running, so stopping can restore it even when
				// its caption was never switched.
				if (sweepstartbutton.Content.ToString() == "STOP TEST" || !sweepstartbutton.IsEnabled)
				{
					sweepstartbutton.Content = "START TEST";
					highthresh.IsEnabled = lowthresh.IsEnabled = sweepstartbutton.IsEnabled =
					sweepstart.IsEnabled = sweepstop.IsEnabled = genvalue.IsEnabled = true;
				}
			}
		}

		void RaiseLoadParameterEvent()
		{
			if (enable_events)
			{
				LoadParameterEventArgs args = new LoadParameterEventArgs(LoadParameterEvent);
				args.sweep = sweep;
				// Sends 0 steps with start true when the caption reads "START TEST", otherwise 150
				// steps with start false.
				args.sweep.steps = (sweepstartbutton.Content.ToString() == "START TEST" ? (byte)0 : (byte)150); // Use 150 steps by default
				args.start = sweepstartbutton.Content.ToString() == "START TEST";
				RaiseEvent(args);
			}
		}

        void RaiseLoadrangeParameterEvent()
        {
            if (enable_events)
            {
                LoadrangeParameterEventArgs args = new LoadrangeParameterEventArgs(LoadrangeParameterEvent);
                // Sends the current thresholds in ohms as the payload.
                args.loadrange = loadrange;
                RaiseEvent(args);
            }
        }

        void RaiseResetLoadmeasParameterEvent()
        {
            if (enable_events)
            {
                LoadrangeParameterEventArgs args = new LoadrangeParameterEventArgs(ResetLoadmeasParameterEvent);
                args.loadrange = loadrange;
                RaiseEvent(args);
            }
        }

        void RaiseGenlevelEvent()
        {
            if (enable_events)
            {
                GainLevelEventArgs args = new GainLevelEventArgs(GainLevelEvent);
                // The level is one of 10, 0 or -10, so the integer cast loses nothing.
                args.idx = (Int32)GetLevelFromIndex();
                RaiseEvent(args);
            }
        }

        void RaiseStartfreqEvent(float f)
        {
            if (enable_events)
            {
                StartFreqEventArgs args = new StartFreqEventArgs(StartFreqEvent);
                args.val = f;
                RaiseEvent(args);
            }
        }

        void RaiseStopfreqEvent(float f)
        {
            if (enable_events)
            {
                StopFreqEventArgs args = new StopFreqEventArgs(StopFreqEvent);
                args.val = f;
                RaiseEvent(args);
            }
        }

        /// <summary>
        /// Returns 0 when there is no selection (index -1) or the index is unknown.
        /// </summary>
        private float GetLevelFromIndex()
        {
            switch (genvalue.SelectedIndex)
            {
                case 0:
                    return 10;
                case 1:
                    return 0;
                case 2:
                    return -10;
            }
            return 0;
        }

        private void genvalue_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // sweep.level is updated before the event, so a later start click sends the same
            // level.
            sweep.level = GetLevelFromIndex();
            RaiseGenlevelEvent();
        }

        private void sweepstartbutton_Click(object sender, RoutedEventArgs e)
        {
            // The click leaves the caption unchanged; the caption read by the raise method changes
            // only through SetRunning.
            sweep.level = GetLevelFromIndex();
            RaiseLoadParameterEvent();
        }

        private void hithreshvalue(float fval)
        {
            loadrange.max = fval;
            String s = fval.ToString("F00", CultureInfo.InvariantCulture) + " Ohm";
            highthresh.Text = s;
        }

        private void lothreshvalue(float fval)
        {
            loadrange.min = fval;
            String s = fval.ToString("F00", CultureInfo.InvariantCulture) + " Ohm";
            lowthresh.Text = s;
        }

        /// <summary>
        /// Lowers the high threshold by 1 ohm, never below the low threshold and never above 10000.
        /// Unparsable text is restored from loadrange.
        /// </summary>
        private void highthresh_ValueDown(object sender, RoutedEventArgs e)
        {
            float fval;
            String s = highthresh.Text;
            if (GetGainFromString(ref s, out fval))
            {
                fval -= 1;

                if (fval < loadrange.min)
                    fval = loadrange.min;
                else if (fval > 10000)
                    fval = 10000;

                hithreshvalue(fval);
                RaiseLoadrangeParameterEvent();
            }
            else
                hithreshvalue(loadrange.max);
        }
        
        /// <summary>
        /// Caps the value at 10000 only; there is no lower clamp here.
        /// </summary>
        private void highthresh_ValueUp(object sender, RoutedEventArgs e)
        {
            float fval;
            String s = highthresh.Text;
            if (GetGainFromString(ref s, out fval))
            {
                fval += 1;

                if (fval > 10000)
                    fval = 10000;

                hithreshvalue(fval);
                RaiseLoadrangeParameterEvent();
            }
            else
                hithreshvalue(loadrange.max);
        }

        /// <summary>
        /// Clamps typed text to the range from the low threshold to 10000; "250 Ohm" stores 250.
        /// </summary>
        private void highthresh_ValueChanged(object sender, RoutedEventArgs e)
        {
            float fval;
            String s = highthresh.Text;
            if (GetGainFromString(ref s, out fval))
            {
                if (fval < loadrange.min)
                    fval = loadrange.min;
                else if (fval > 10000)
                    fval = 10000;

                hithreshvalue(fval);
                RaiseLoadrangeParameterEvent();
            }
            else
                hithreshvalue(loadrange.max);
        }
        
        private void highthresh_ValueCancelled(object sender, RoutedEventArgs e)
        {
            hithreshvalue(loadrange.max);
        }

        /// <summary>
        /// Lowers the low threshold by 1 ohm within 0..1000; unlike the up and typed paths, it is
        /// not checked against the high threshold.
        /// </summary>
        private void lowthresh_ValueDown(object sender, RoutedEventArgs e)
        {
            float fval;
            String s = lowthresh.Text;
            if (GetGainFromString(ref s, out fval))
            {
                fval -= 1;

                if (fval < 0)
                    fval = 0;
                else if (fval > 1000)
                    fval = 1000;

                lothreshvalue(fval);
                RaiseLoadrangeParameterEvent();
            }
            else
                lothreshvalue(loadrange.min);
        }
        
        /// <summary>
        /// Clamps to 0..1000 and then to the high threshold, so with a high threshold of 300, a
        /// value of 300 stays at 300.
        /// </summary>
        private void lowthresh_ValueUp(object sender, RoutedEventArgs e)
        {
            float fval;
            String s = lowthresh.Text;
            if (GetGainFromString(ref s, out fval))
            {
                fval += 1;

                if (fval < 0)
                    fval = 0;
                else if (fval > 1000)
                    fval = 1000;

                if (fval > loadrange.max)
                    fval = loadrange.max;

                lothreshvalue(fval);
                RaiseLoadrangeParameterEvent();
            }
            else
                lothreshvalue(loadrange.min);
        }

        /// <summary>
        /// Typed text gets the same two clamps as the up-handler: first 0..1000, then the high
        /// threshold.
        /// </summary>
        private void lowthresh_ValueChanged(object sender, RoutedEventArgs e)
        {
            float fval;
            String s = lowthresh.Text;
            if (GetGainFromString(ref s, out fval))
            {
                if (fval < 0)
                    fval = 0;
                else if (fval > 1000)
                    fval = 1000;

                if (fval > loadrange.max)
                    fval = loadrange.max;

                lothreshvalue(fval);
                RaiseLoadrangeParameterEvent();
            }
            else
                lothreshvalue(loadrange.min);
        }
        
        private void lowthresh_ValueCancelled(object sender, RoutedEventArgs e)
        {
            lothreshvalue(loadrange.min);
        }

        /// <summary>
        /// Sends the reset request with the current thresholds; the stored measurements stay as
        /// they are until the host calls SetLoadMinMax.
        /// </summary>
        private void resetmeasload_MouseDown(object sender, MouseButtonEventArgs e)
        {
            RaiseResetLoadmeasParameterEvent();
        }

        private void Grid_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
            // The tooltip is rebuilt each time it opens, so it shows the values from the latest
            // SetLoadMinMax call.
            Grid s = sender as Grid;
            s.ToolTip = "Lowest Load Occured:\t" + loadmeas.min.ToString(loadmeas.min > 10000000 ? "E" : "F01", CultureInfo.InvariantCulture) + " Ohm"
                + "\nHighest Load Occured:\t" + loadmeas.max.ToString(loadmeas.max > 10000000 ? "E" : "F01", CultureInfo.InvariantCulture) + " Ohm"
                + "\nActual Load:\t\t" + load.ToString(loadmeas.max > 10000000 ? "E" : "F01", CultureInfo.InvariantCulture) + " Ohm";
        }

        #endregion
    }
}
