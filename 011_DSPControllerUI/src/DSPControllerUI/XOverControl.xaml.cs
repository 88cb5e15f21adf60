/*
 * Shows and edits one crossover channel's settings (high- and low-pass filter type and frequency,
 * trim, polarity, delay with its unit and bypass, and mute) and keeps them in the xover field.
 * Values come in two ways. The host calls the public Set* methods, which write xover and the
 * controls with enable_events off so the control handlers stay quiet. The user edits text boxes,
 * combo boxes and toggles, whose handlers parse the text, clamp it, store it through the same
 * private setters and then raise the bubbling Parameter event carrying xover. Mute and trim
 * changes go out on their own MuteChanged and TrimChanged events, and copy and paste menu items
 * move the whole parameter set or a single filter through the clipboard as marshalled struct
 * bytes.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.IO;
using QuasaRel;

namespace DSPControllerUI
{
    /// <summary>
    /// XOverControl.xaml 的互動邏輯
    /// </summary>
    public partial class XOverControl : UserControl
    {
        public DEVICE globaldevicedata;
        /// <summary>
        /// Working parameter set for this channel. Each private setter writes its field here as
        /// well as into its control, and RaiseEvent hands this struct to Parameter listeners, so
        /// the stored values and the display move together.
        /// </summary>
        DSP.XOVEREXPARAMETER xover;
        /// <summary>
        /// Gate for outgoing events. It stays false until Loaded, and each public Set* method
        /// clears it around its writes so that setting IsChecked or SelectedValue in code does not
        /// come back out as a user edit. Each of those methods leaves it true on return, even when
        /// called before Loaded.
        /// </summary>
        bool enable_events;
        /// <summary>
        /// All three routed events bubble, so a parent element can handle them for several channel
        /// controls in one place. Parameter carries the full xover set, while MuteChanged and
        /// TrimChanged use XOverParameterEventArgs2.
        /// </summary>
        public static RoutedEvent ParameterEvent = EventManager.RegisterRoutedEvent("Parameter", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(XOverControl));
        public static RoutedEvent MuteChangedEvent = EventManager.RegisterRoutedEvent("MuteChanged", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(XOverControl));
        public static RoutedEvent TrimChangedEvent = EventManager.RegisterRoutedEvent("TrimChanged", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(XOverControl));
        /// <summary>
        /// Passed as the third argument to DSP.Delay.DelayInMS and DelayInUnit in every delay
        /// handler; nothing here changes it.
        /// </summary>
        private float delaytemp = 20;
        /// <summary>
        /// Both operands are int, so 20000 / 1000 is integer division giving 20 before the float
        /// assignment. The delay handlers clamp the DelayInMS result to the range 0 to Max.
        /// </summary>
        private float Max = 20000 / 1000;
        /// <summary>
        /// ChangeCaption runs whenever Caption changes and copies the new text into channellabel.
        /// </summary>
        public static readonly DependencyProperty CaptionProperty = DependencyProperty.Register("Caption", typeof(string), typeof(XOverControl), new FrameworkPropertyMetadata(ChangeCaption));
        public XOverControl()
        {
            InitializeComponent();

            // Stepping the enum with ++ walks its underlying values, so every value from THRU to
            // BUTTER_THIRTYSIX_DB gets an entry, then LINKWZ_THIRTYSIX_DB, then the
            // BESSEL_FOURTYTWO_DB to LINKWZ_FOURTYEIGHT_DB range. Both lists get identical labels,
            // which lets hptype and lptype select an entry by string and lets the SelectionChanged
            // handlers map it back.
            for (DSP.XOVERTYPE i = DSP.XOVERTYPE.THRU; i <= DSP.XOVERTYPE.BUTTER_THIRTYSIX_DB; ++i)
            {
                hpfilter.Items.Add(XOverTypeToXOverString(i));
                lpfilter.Items.Add(XOverTypeToXOverString(i));
            }
            hpfilter.Items.Add(XOverTypeToXOverString(DSP.XOVERTYPE.LINKWZ_THIRTYSIX_DB));
            lpfilter.Items.Add(XOverTypeToXOverString(DSP.XOVERTYPE.LINKWZ_THIRTYSIX_DB));
            for (DSP.XOVERTYPE i = DSP.XOVERTYPE.BESSEL_FOURTYTWO_DB; i <= DSP.XOVERTYPE.LINKWZ_FOURTYEIGHT_DB; ++i)
            {
                hpfilter.Items.Add(XOverTypeToXOverString(i));
                lpfilter.Items.Add(XOverTypeToXOverString(i));
            }
        }

        /// <summary>
        /// Maps the letters from a delay entry to a unit, ignoring case, and the first match wins.
        /// The exact test for "m" comes before the "ms" prefix, so a bare m means metres while "ms"
        /// is milliseconds; other m-words fall to "mt" or "me". "sa" is tested before "se" so
        /// "samples" and "sec" separate. Text that matches nothing, such as an empty string or a
        /// bare "s", leaves unit as passed in. So the "1.5 s" that delay() writes for seconds
        /// parses back with the stored unit kept.
        /// </summary>
        private void GetDelayUnit(ref string s, ref DSP.DELAYUNIT unit)
        {
            if (string.Compare(s, "m", true) == 0)
                unit = DSP.DELAYUNIT.MTR;
            else if (s.StartsWith("ms", true, null))
                unit = DSP.DELAYUNIT.MS;
            else if (s.StartsWith("sa", true, null))
                unit = DSP.DELAYUNIT.SMP;
            else if (s.StartsWith("f", true, null))
                unit = DSP.DELAYUNIT.FEET;
            else if (s.StartsWith("i", true, null))
                unit = DSP.DELAYUNIT.INCH;
            else if (s.StartsWith("mt", true, null))
                unit = DSP.DELAYUNIT.MTR;
            else if (s.StartsWith("me", true, null))
                unit = DSP.DELAYUNIT.MTR;
            else if (s.StartsWith("c", true, null))
                unit = DSP.DELAYUNIT.CM;
            else if (s.StartsWith("u", true, null))
                unit = DSP.DELAYUNIT.US;
            else if (s.StartsWith("se", true, null))
                unit = DSP.DELAYUNIT.SEC;
        }

        /// <summary>
        /// Gives the display suffix for a unit. Every suffix except "s" is recognised again by the
        /// string overload above ("mtr" by "mt", "samples" by "sa"), and "s" keeps the current
        /// unit. A unit with no case gives an empty suffix. The ref parameter is only read.
        /// </summary>
        private string GetDelayUnit(ref DSP.DELAYUNIT unit)
        {
            switch (unit)
            {
                case DSP.DELAYUNIT.MS:
                    return "ms";
                case DSP.DELAYUNIT.SMP:
                    return "samples";
                case DSP.DELAYUNIT.FEET:
                    return "feet";
                case DSP.DELAYUNIT.INCH:
                    return "inch";
                case DSP.DELAYUNIT.MTR:
                    return "mtr";
                case DSP.DELAYUNIT.CM:
                    return "cm";
                case DSP.DELAYUNIT.US:
                    return "us";
                case DSP.DELAYUNIT.SEC:
                    return "s";
            }
            return "";
        }

        /// <summary>
        /// Turns a filter-list label back into its type. Labels must match XOverTypeToXOverString
        /// exactly, including spaces and case, and any unmatched string yields THRU.
        /// </summary>
        DSP.XOVERTYPE XOverStringToXOverType(string type)
        {
            switch (type)
            {
                case "thru":
                    return DSP.XOVERTYPE.THRU;
                case "6 dB":
                    return DSP.XOVERTYPE.SIX_DB;
                case "12dB/0.5":
                    return DSP.XOVERTYPE.TWELVE_DB_Q_05;
                case "12dB/0.6":
                    return DSP.XOVERTYPE.TWELVE_DB_Q_06;
                case "12dB/0.7":
                    return DSP.XOVERTYPE.TWELVE_DB_Q_07;
                case "12dB/0.8":
                    return DSP.XOVERTYPE.TWELVE_DB_Q_08;
                case "12dB/1.0":
                    return DSP.XOVERTYPE.TWELVE_DB_Q_10;
                case "12dB/1.2":
                    return DSP.XOVERTYPE.TWELVE_DB_Q_12;
                case "12dB/1.5":
                    return DSP.XOVERTYPE.TWELVE_DB_Q_15;
                case "12dB/2.0":
                    return DSP.XOVERTYPE.TWELVE_DB_Q_20;
                case "Bessel 12":
                    return DSP.XOVERTYPE.BESSEL_TWELVE_DB;
                case "Butter 12":
                    return DSP.XOVERTYPE.BUTTERWORTH_TWELVE_DB;
                case "Linkw 12":
                    return DSP.XOVERTYPE.LINKWITZ_TWELVE_DB;
                case "Bessel 18":
                    return DSP.XOVERTYPE.BESSEL_EIGHTEEN_DB;
                case "Butter 18":
                    return DSP.XOVERTYPE.BUTTERWORTH_EIGHTEEN_DB;
                case "Bessel 24":
                    return DSP.XOVERTYPE.BESSEL_TWENTYFOUR_DB;
                case "Butter 24":
                    return DSP.XOVERTYPE.BUTTERWORTH_TWENTYFOUR_DB;
                case "Linkw 24":
                    return DSP.XOVERTYPE.LINKWITZ_TWENTYFOUR_DB;
                case "Bessel 30":
                    return DSP.XOVERTYPE.BESSEL_THIRTY_DB;
                case "Butter 30":
                    return DSP.XOVERTYPE.BUTTER_THIRTY_DB;
                case "Bessel 36":
                    return DSP.XOVERTYPE.BESSEL_THIRTYSIX_DB;
                case "Butter 36":
                    return DSP.XOVERTYPE.BUTTER_THIRTYSIX_DB;
                case "Bessel 42":
                    return DSP.XOVERTYPE.BESSEL_FOURTYTWO_DB;
                case "Butter 42":
                    return DSP.XOVERTYPE.BUTTER_FOURTYTWO_DB;
                case "Bessel 48":
                    return DSP.XOVERTYPE.BESSEL_FOURTYEIGHT_DB;
                case "Butter 48":
                    return DSP.XOVERTYPE.BUTTER_FOURTYEIGHT_DB;
                case "Linkw 36":
                    return DSP.XOVERTYPE.LINKWZ_THIRTYSIX_DB;
                case "Linkw 48":
                    return DSP.XOVERTYPE.LINKWZ_FOURTYEIGHT_DB;
            }
            return DSP.XOVERTYPE.THRU;
        }

        /// <summary>
        /// Gives the label shown in both filter lists. A type without a case shows as "thru", the
        /// same fallback the reverse mapping uses.
        /// </summary>
        private string XOverTypeToXOverString(DSP.XOVERTYPE type)
        {
            switch (type)
            {
                case DSP.XOVERTYPE.THRU:
                    return "thru";
                case DSP.XOVERTYPE.SIX_DB:
                    return "6 dB";
                case DSP.XOVERTYPE.TWELVE_DB_Q_05:
                    return "12dB/0.5";
                case DSP.XOVERTYPE.TWELVE_DB_Q_06:
                    return "12dB/0.6";
                case DSP.XOVERTYPE.TWELVE_DB_Q_07:
                    return "12dB/0.7";
                case DSP.XOVERTYPE.TWELVE_DB_Q_08:
                    return "12dB/0.8";
                case DSP.XOVERTYPE.TWELVE_DB_Q_10:
                    return "12dB/1.0";
                case DSP.XOVERTYPE.TWELVE_DB_Q_12:
                    return "12dB/1.2";
                case DSP.XOVERTYPE.TWELVE_DB_Q_15:
                    return "12dB/1.5";
                case DSP.XOVERTYPE.TWELVE_DB_Q_20:
                    return "12dB/2.0";
                case DSP.XOVERTYPE.BESSEL_TWELVE_DB:
                    return "Bessel 12";
                case DSP.XOVERTYPE.BUTTERWORTH_TWELVE_DB:
                    return "Butter 12";
                case DSP.XOVERTYPE.LINKWITZ_TWELVE_DB:
                    return "Linkw 12";
                case DSP.XOVERTYPE.BESSEL_EIGHTEEN_DB:
                    return "Bessel 18";
                case DSP.XOVERTYPE.BUTTERWORTH_EIGHTEEN_DB:
                    return "Butter 18";
                case DSP.XOVERTYPE.BESSEL_TWENTYFOUR_DB:
                    return "Bessel 24";
                case DSP.XOVERTYPE.BUTTERWORTH_TWENTYFOUR_DB:
                    return "Butter 24";
                case DSP.XOVERTYPE.LINKWITZ_TWENTYFOUR_DB:
                    return "Linkw 24";
                case DSP.XOVERTYPE.BESSEL_THIRTY_DB:
                    return "Bessel 30";
                case DSP.XOVERTYPE.BUTTER_THIRTY_DB:
                    return "Butter 30";
                case DSP.XOVERTYPE.BESSEL_THIRTYSIX_DB:
                    return "Bessel 36";
                case DSP.XOVERTYPE.BUTTER_THIRTYSIX_DB:
                    return "Butter 36";
                case DSP.XOVERTYPE.BESSEL_FOURTYTWO_DB:
                    return "Bessel 42";
                case DSP.XOVERTYPE.BUTTER_FOURTYTWO_DB:
                    return "Butter 42";
                case DSP.XOVERTYPE.BESSEL_FOURTYEIGHT_DB:
                    return "Bessel 48";
                case DSP.XOVERTYPE.BUTTER_FOURTYEIGHT_DB:
                    return "Butter 48";
                case DSP.XOVERTYPE.LINKWZ_FOURTYEIGHT_DB:
                    return "Linkw 48";
                case DSP.XOVERTYPE.LINKWZ_THIRTYSIX_DB:
                    return "Linkw 36";
            }
            return "thru";
        }

        /// <summary>
        /// Splits delay text into a number and unit letters in one pass. Digits append to the
        /// number and the first '.' or ',' becomes the decimal point. Letters from anywhere collect
        /// into the unit word, and spaces are skipped. Any other character, including a second
        /// separator or a minus sign, ends the scan. For "12,5 ms" this gives 12.5 and MS; "1.2.3"
        /// gives 1.2. The unit is set only when the number parses, and callers pass
        /// xover.delay.unit by ref, so typing a different unit word switches the stored unit.
        /// </summary>
        bool GetDelayFromString(ref string s, out float fval, ref DSP.DELAYUNIT unit)
        {
            fval = 0;
            int hash = 0;
            string ival = "";
            string ival2 = "";
            foreach (char c in s)
            {
                if ((c >= '0') && (c <= '9'))
                {
                    ival += c;
                }
                else if (((c == '.') || (c == ',')) && (hash == 0))
                {
                    if (c == ',')
                        ival += '.';
                    else
                        ival += c;
                    ++hash;
                }
                else if (((c >= 'a') && (c <= 'z')) || ((c >= 'A') && (c <= 'Z')))
                {
                    ival2 += c;
                }
                else if (c == ' ')
                {
                    continue;
                }
                else break;
            }

            // Commas were already turned into dots during the scan, so invariant-culture parsing
            // reads the decimal point correctly. Text with no digits leaves an empty or dot-only
            // string, which fails here and returns false.
            if (float.TryParse(ival, System.Globalization.NumberStyles.Float | System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.InvariantCulture.NumberFormat, out fval))
            {
                GetDelayUnit(ref ival2, ref unit);
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Reads a frequency. Digits and every '.' or ',' go into the number (commas become dots),
        /// and spaces are skipped. 'k' or 'K' multiplies by 1000 and ends the scan; any other
        /// character also ends it. The result is rounded half up to an int: "1,5k" gives 1500, "440
        /// Hz" stops at 'H' and gives 440, and "2 kHz" gives 2000. Text that doesn't parse, such as
        /// one with two dots, returns false with ival 0.
        /// </summary>
        bool GetFreqFromString(ref string s, out int ival)
        {
            ival = 0;
            int k = 0;
            string ival2 = "";
            foreach (char c in s)
            {
                if (((c >= '0') && (c <= '9')) || (c == '.') || (c == ','))
                {
                    if (c == ',')
                        ival2 += '.';
                    else
                        ival2 += c;
                }
                else if ((c == 'k') || (c == 'K'))
                {
                    k = 1;
                    break;
                }
                else if (c == ' ')
                    continue;
                else break;
            }
            float fval = 0;
            if (float.TryParse(ival2, System.Globalization.NumberStyles.Float | System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.InvariantCulture.NumberFormat, out fval))
            {
                if (k == 1)
                    fval *= 1000;
                ival = (int)(fval + 0.5f);
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Reads a gain such as "-3.5 dB". Digits, '.', ',' (turned into '.') and '-' are kept
        /// until the first other character, so the space before "dB" ends the scan. Nothing is
        /// skipped, so a leading space gives an empty string and a false result.
        /// </summary>
        bool GetGainFromString(ref string s, out float fval)
        {
            fval = 0;
            string ival1 = "";
            foreach (char c in s)
            {
                if (((c >= '0') && (c <= '9')))
                {
                    ival1 += c;
                }
                else if (((c == '.') || (c == ',')) || (c == '-'))
                {
                    if (c == ',')
                        ival1 += '.';
                    else
                        ival1 += c;
                }
                else break;
            }
            return float.TryParse(ival1, System.Globalization.NumberStyles.Float | System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.InvariantCulture.NumberFormat, out fval);
        }

        /// <summary>
        /// Events stay disabled until the control has loaded, so value changes made while the XAML
        /// initialises the controls raise nothing.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            enable_events = true;
        }


        /// <summary>
        /// CLR event wrappers, so handlers for the routed events above can be attached in XAML or
        /// code.
        /// </summary>
        public event RoutedEventHandler Parameter
        {
            add { AddHandler(ParameterEvent, value); }
            remove { RemoveHandler(ParameterEvent, value); }
        }

        public event RoutedEventHandler MuteChanged
        {
            add { AddHandler(MuteChangedEvent, value); }
            remove { RemoveHandler(MuteChangedEvent, value); }
        }

        public event RoutedEventHandler TrimChanged
        {
            add { AddHandler(TrimChangedEvent, value); }
            remove { RemoveHandler(TrimChangedEvent, value); }
        }

        public string Caption
        {
            get { return (string)GetValue(CaptionProperty); }
            set { SetValue(CaptionProperty, value); }
        }

        /// <summary>
        /// Property-changed callback for Caption. UpdateCaption sets Caption to the value it
        /// already holds, which WPF does not treat as a change, so the callback does not run again.
        /// </summary>
        public static void ChangeCaption(DependencyObject source, DependencyPropertyChangedEventArgs e)
        {
            XOverControl ConSrc = source as XOverControl;
            ConSrc.UpdateCaption(e.NewValue.ToString());
        }

        private void UpdateCaption(string caption)
        {
            this.Caption = caption;
            channellabel.Content = Caption;
        }

        /// <summary>
        /// bypassdelay keeps this as the inverse of the delay bypass flag.
        /// </summary>
        public static readonly DependencyProperty IsNotBypassedProperty = DependencyProperty.Register("IsNotBypassed", typeof(bool), typeof(XOverControl), new FrameworkPropertyMetadata());
        public bool IsNotBypassed
        {
            get
            {
                return (bool)GetValue(IsNotBypassedProperty);
            }
            set
            {
                SetValue(IsNotBypassedProperty, value);
            }
        }

        /// <summary>
        /// The private setters from here through lpfreq each write one field of xover and show it
        /// in its control, without raising Parameter themselves; the caller decides whether to
        /// raise afterwards.
        /// </summary>
        private void lptype(DSP.XOVERTYPE ival)
        {
            xover.xover.lopass.type = ival;
            // Assigning SelectedValue fires lpfilter_SelectionChanged, which is why host-driven
            // calls wrap this in enable_events = false.
            lpfilter.SelectedValue = XOverTypeToXOverString(ival);
        }
        private void hptype(DSP.XOVERTYPE ival)
        {
            xover.xover.hipass.type = ival;
            hpfilter.SelectedValue = XOverTypeToXOverString(ival);
        }
        /// <summary>
        /// The polarity list index and the inv value are used as the same number, so the list's
        /// item order has to match the inv values.
        /// </summary>
        private void pol(int ival)
        {
            xover.inv = ival;
            polarity.SelectedIndex = ival;
        }
        private void bypassdelay(bool ival)
        {
            xover.delay.bypass = ival;
            xoverdelaybypass.IsChecked = ival;
            IsNotBypassed = !ival;
        }
        /// <summary>
        /// Rounds before storing, so xover holds exactly what is shown. Seconds keep three decimals
        /// and every other unit keeps one: 1.23456 in SEC becomes "1.235 s", and 3.14 in MS becomes
        /// "3.1 ms". Invariant-culture text always uses '.', which GetDelayFromString reads back.
        /// </summary>
        private void delay(float fval)
        {
            string s = "";
            if (xover.delay.unit == DSP.DELAYUNIT.SEC)
            {
                xover.delay.delayvalue = (float)Math.Round(fval, 3);
                s = xover.delay.delayvalue.ToString(System.Globalization.CultureInfo.InvariantCulture.NumberFormat) + " " + GetDelayUnit(ref xover.delay.unit);
            }
            else
            {
                xover.delay.delayvalue = (float)Math.Round(fval, 1);
                s = xover.delay.delayvalue.ToString(System.Globalization.CultureInfo.InvariantCulture.NumberFormat) + " " + GetDelayUnit(ref xover.delay.unit);
            }
            this.delayvalue.Text = s;
        }
        /// <summary>
        /// Changes only the unit and re-displays the existing number under it. No conversion
        /// happens, so 2.5 in MS switched to FEET shows "2.5 feet".
        /// </summary>
        private void unit(DSP.DELAYUNIT unit)
        {
            xover.delay.unit = unit;
            delay(xover.delay.delayvalue);
        }

        /// <summary>
        /// Stores the frequency unrounded but shows it rounded to whole hertz, switching to kHz
        /// when that whole number is a multiple of 1000. For example, 1000 shows "1 kHz", 1500
        /// shows "1500 Hz" and 20000 shows "20 kHz"; a value that rounds to 0 shows "0 kHz". The Up
        /// and Down handlers read this text back through GetFreqFromString, so the format must stay
        /// parseable there.
        /// </summary>
        private void hpfreq(float fval)
        {
            // Adding 0.5 and truncating rounds half up for positive values, so 999.6 becomes 1000
            // and shows as "1 kHz".
            int ival = (int)(fval + 0.5f);
            xover.xover.hipass.freq = fval;
            int j = 0;
            if ((ival % 1000 == 0))
            {
                ival = ival / 1000;
                j = 1;
            }
            string s = ival.ToString(System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
            if (j == 1)
                s += " kHz";
            else
                s += " Hz";
            hpfreqvalue.Text = s;
        }
        /// <summary>
        /// Same storing and formatting as hpfreq, for the low-pass filter.
        /// </summary>
        private void lpfreq(float fval)
        {
            int ival = (int)(fval + 0.5f);
            xover.xover.lopass.freq = fval;
            int j = 0;
            if ((ival % 1000 == 0))
            {
                ival = ival / 1000;
                j = 1;
            }
            string s = ival.ToString(System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
            if (j == 1)
                s += " kHz";
            else
                s += " Hz";
            lpfreqvalue.Text = s;
        }

        /// <summary>
        /// Each public Set* method follows this shape: turn events off, apply through the private
        /// setter, turn them back on. Control handlers fired by these writes therefore raise no
        /// Parameter, MuteChanged or TrimChanged events.
        /// </summary>
        public void SetMute(bool b)
        {
            enable_events = false;
            mute(b);
            enable_events = true;
        }

        private void mute(bool m)
        {
            mutebutton.IsChecked = m;
        }

        /// <summary>
        /// Mute is reported on its own event, carrying just the new checked state in eva.mute,
        /// rather than through Parameter.
        /// </summary>
        private void mute_Checked(object sender, RoutedEventArgs e)
        {
            if (enable_events)
            {
                XOverParameterEventArgs2 eva = new XOverParameterEventArgs2(MuteChangedEvent);
                eva.mute = true;
                RaiseEvent(eva);
            }
        }

        private void mute_Unchecked(object sender, RoutedEventArgs e)
        {
            if (enable_events)
            {
                XOverParameterEventArgs2 eva = new XOverParameterEventArgs2(MuteChangedEvent);
                eva.mute = false;
                RaiseEvent(eva);
            }
        }

        public void SetTrim(float l)
        {
            enable_events = false;
            trim(l);
            enable_events = true;
        }
        /// <summary>
        /// Clamps to -30 through 6 dB and rounds to 0.1 before storing, so 7.3 becomes 6 and -12.34
        /// becomes -12.3. The same value goes into xover.trim and the text.
        /// </summary>
        private void trim(float l)
        {
            if (l > 6)
                l = 6;
            else if (l < -30)
                l = -30;
            l = (float)Math.Round(l, 1);
            xover.trim = l;
            string s = l.ToString(System.Globalization.CultureInfo.InvariantCulture.NumberFormat) + " dB";
            trimvalue.Text = s;
        }

        /// <summary>
        /// Applies a full parameter set field by field. The parameter shadows the xover field, so
        /// reads come from the caller's struct while each setter writes the field. unit runs before
        /// delay, so the delay is formatted with the incoming unit, and unit's re-display of the
        /// old delay value is immediately replaced. Because trim clamps, the stored trim can differ
        /// from the value passed in.
        /// </summary>
        private void parameter(ref DSP.XOVEREXPARAMETER xover)
        {
            lptype(xover.xover.lopass.type);
            hptype(xover.xover.hipass.type);
            lpfreq(xover.xover.lopass.freq);
            hpfreq(xover.xover.hipass.freq);
            trim(xover.trim);
            pol(xover.inv);
            unit(xover.delay.unit);
            delay(xover.delay.delayvalue);
            bypassdelay(xover.delay.bypass);
        }

        public void SetParameter(ref DSP.XOVEREXPARAMETER xover)
        {
            enable_events = false;
            parameter(ref xover);
            enable_events = true;
        }
        public void SetLpType(DSP.XOVERTYPE t)
        {
            enable_events = false;
            lptype(t);
            enable_events = true;
        }
        public void SetHpType(DSP.XOVERTYPE t)
        {
            enable_events = false;
            hptype(t);
            enable_events = true;
        }
        public void SetLpFreq(float fval)
        {
            enable_events = false;
            lpfreq(fval);
            enable_events = true;
        }
        public void SetHpFreq(float fval)
        {
            enable_events = false;
            hpfreq(fval);
            enable_events = true;
        }
        public void SetPol(int ival)
        {
            enable_events = false;
            pol(ival);
            enable_events = true;
        }
        public void SetDelay(float fval)
        {
            enable_events = false;
            delay(fval);
            enable_events = true;
        }
        public void SetDelayUnit(DSP.DELAYUNIT u)
        {
            enable_events = false;
            unit(u);
            enable_events = true;
        }
        public void SetDelayBypass(bool b)
        {
            enable_events = false;
            bypassdelay(b);
            enable_events = true;
        }

        /// <summary>
        /// Steps the shown trim down by 0.1 dB: "0 dB" parses to 0 and becomes -0.1, and the clamp
        /// holds it at -30. RaiseEvent fires only when enable_events is set.
        /// </summary>
        private void trimvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = trimvalue.Text;
            if (GetGainFromString(ref s, out fval))
            {
                fval = fval - 0.1f;
                if (fval < -30)
                    fval = -30;
                else if (fval > 6)
                    fval = 6;
                trim(fval);
                RaiseEvent();
            }
            else
            {
                // The parser never reassigns s, so this writes back the same text that is already
                // shown.
                trimvalue.Text = s;
            }
        }
        /// <summary>
        /// Mirror of ValueDown: "5.95 dB" would reach 6.05 and is clamped to 6.
        /// </summary>
        private void trimvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = trimvalue.Text;
            if (GetGainFromString(ref s, out fval))
            {
                fval = fval + 0.1f;
                if (fval < -30)
                    fval = -30;
                else if (fval > 6)
                    fval = 6;
                trim(fval);
                RaiseEvent();
            }
            else
            {
                trimvalue.Text = s;
            }
        }
        /// <summary>
        /// Committed typed text is clamped and applied. Unreadable text is replaced by the stored
        /// trim, so the box goes back to the value xover holds.
        /// </summary>
        private void trimvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = trimvalue.Text;
            if (GetGainFromString(ref s, out fval))
            {
                if (fval < -30)
                    fval = -30;
                else if (fval > 6)
                    fval = 6;
                trim(fval);
                RaiseEvent();
            }
            else
            {
                trim(xover.trim);
            }
        }
        /// <summary>
        /// Cancelling an edit re-shows the stored trim and drops the typed text.
        /// </summary>
        private void trimvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            trim(xover.trim);
        }

        /// <summary>
        /// Steps in whole kHz when the shown value is an exact multiple of 1000 above 1000, and
        /// otherwise by 1 Hz. "3 kHz" becomes 2000 ("2 kHz"), while "1 kHz" becomes 999 ("999 Hz").
        /// The result is clamped to 20 through 20000 Hz before hpfreq stores it.
        /// </summary>
        private void hpfreqvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            int ival;
            string s = hpfreqvalue.Text;
            if (GetFreqFromString(ref s, out ival))
            {
                if (((ival % 1000) == 0) && (ival > 1000))
                {
                    ival = ival - 1000;
                }
                else
                {
                    --ival;
                }
                if (ival < 20)
                    ival = 20;
                else if (ival > 20000)
                    ival = 20000;
                this.hpfreq(ival);
                RaiseEvent();
            }
            else
            {
                hpfreqvalue.Text = s;
            }
        }
        /// <summary>
        /// Mirror of ValueDown: "2 kHz" becomes 3000, but "1 kHz" goes to 1001 because 1000 itself
        /// takes the 1 Hz step. "20 kHz" would reach 21000 and is clamped back to 20000.
        /// </summary>
        private void hpfreqvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            int ival;
            string s = hpfreqvalue.Text;
            if (GetFreqFromString(ref s, out ival))
            {
                if (((ival % 1000) == 0) && (ival > 1000))
                {
                    ival = ival + 1000;
                }
                else
                {
                    ++ival;
                }
                if (ival < 20)
                    ival = 20;
                else if (ival > 20000)
                    ival = 20000;
                hpfreq(ival);
                RaiseEvent();
            }
            else
            {
                hpfreqvalue.Text = s;
            }
        }
        /// <summary>
        /// Typed text, including a "k" suffix, is clamped to 20 through 20000 Hz. Text that doesn't
        /// parse re-shows the stored frequency.
        /// </summary>
        private void hpfreqvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            int ival;
            string s = hpfreqvalue.Text;
            if (GetFreqFromString(ref s, out ival))
            {
                if (ival < 20)
                    ival = 20;
                else if (ival > 20000)
                    ival = 20000;
                hpfreq(ival);
                RaiseEvent();
            }
            else
            {
                // The cast drops any fraction, and hpfreq stores that truncated number back into
                // xover, so 1000.7 becomes 1000.
                hpfreq((int)xover.xover.hipass.freq);
            }
        }
        private void hpfreqvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            hpfreq((int)xover.xover.hipass.freq);
        }

        /// <summary>
        /// Same stepping and clamping as the high-pass handlers, applied to the low-pass text box
        /// and xover.xover.lopass.
        /// </summary>
        private void lpfreqvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            int ival;
            string s = lpfreqvalue.Text;
            if (GetFreqFromString(ref s, out ival))
            {
                if (((ival % 1000) == 0) && (ival > 1000))
                {
                    ival = ival - 1000;
                }
                else
                {
                    --ival;
                }
                if (ival < 20)
                    ival = 20;
                else if (ival > 20000)
                    ival = 20000;
                lpfreq(ival);
                RaiseEvent();
            }
            else
            {
                lpfreqvalue.Text = s;
            }
        }

        private void lpfreqvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            int ival;
            string s = lpfreqvalue.Text;
            if (GetFreqFromString(ref s, out ival))
            {
                if (((ival % 1000) == 0) && (ival > 1000))
                {
                    ival = ival + 1000;
                }
                else
                {
                    ++ival;
                }
                if (ival < 20)
                    ival = 20;
                else if (ival > 20000)
                    ival = 20000;
                lpfreq(ival);
                RaiseEvent();
            }
            else
            {
                lpfreqvalue.Text = s;
            }
        }
        /// <summary>
        /// Same parse, clamp and fallback as hpfreqvalue_ValueChanged, for the low-pass filter.
        /// </summary>
        private void lpfreqvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            int ival;
            string s = lpfreqvalue.Text;
            if (GetFreqFromString(ref s, out ival))
            {
                if (ival < 20)
                    ival = 20;
                else if (ival > 20000)
                    ival = 20000;
                lpfreq(ival);
                RaiseEvent();
            }
            else
            {
                lpfreq((int)xover.xover.lopass.freq);
            }
        }
        private void lpfreqvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            lpfreq((int)xover.xover.lopass.freq);
        }

        /// <summary>
        /// Steps the delay by 0.1 in whatever unit the text names; parsing can switch
        /// xover.delay.unit first. The stepped value is converted with DelayInMS and clamped to 0
        /// through Max. It is then divided by 1000 and converted back with DelayInUnit in the same
        /// unit, and delay() rounds and shows it.
        /// </summary>
        private void delayvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = delayvalue.Text;
            if (GetDelayFromString(ref s, out fval, ref xover.delay.unit))
            {
                fval = fval - 0.1f;
                float fval2;
                fval2 = DSP.Delay.DelayInMS(fval, xover.delay.unit, delaytemp);
                if (fval2 < 0)
                    fval2 = 0;
                else if (fval2 > Max)
                    fval2 = Max;
                delay(DSP.Delay.DelayInUnit(fval2 / 1000, xover.delay.unit, delaytemp));
                RaiseEvent();
            }
            else
            {
                delayvalue.Text = s;
            }
        }
        /// <summary>
        /// Same conversion and clamp as ValueDown, stepping up by 0.1, so a step whose converted
        /// value passes Max is held at Max before converting back.
        /// </summary>
        private void delayvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = delayvalue.Text;
            if (GetDelayFromString(ref s, out fval, ref xover.delay.unit))
            {
                fval = fval + 0.1f;
                float fval2;
                fval2 = DSP.Delay.DelayInMS(fval, xover.delay.unit, delaytemp);
                if (fval2 < 0)
                    fval2 = 0;
                else if (fval2 > Max)
                    fval2 = Max;
                delay(DSP.Delay.DelayInUnit(fval2 / 1000, xover.delay.unit, delaytemp));
                RaiseEvent();
            }
            else
            {
                delayvalue.Text = s;
            }
        }
        /// <summary>
        /// Applies typed delay text with the same conversion and clamp. If the text names a unit,
        /// the stored unit changes and the result is shown in it. Unreadable text leaves the unit
        /// alone and re-shows the stored delay.
        /// </summary>
        private void delayvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = delayvalue.Text;
            if (GetDelayFromString(ref s, out fval, ref xover.delay.unit))
            {
                float fval2;
                fval2 = DSP.Delay.DelayInMS(fval, xover.delay.unit, delaytemp);
                if (fval2 < 0)
                    fval2 = 0;
                else if (fval2 > Max)
                    fval2 = Max;
                delay(DSP.Delay.DelayInUnit(fval2 / 1000, xover.delay.unit, delaytemp));
                RaiseEvent();
            }
            else
            {
                delay(xover.delay.delayvalue);
            }
        }
        private void delayvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            delay(xover.delay.delayvalue);
        }

        /// <summary>
        /// The bypass toggle updates xover and IsNotBypassed only while events are enabled. When
        /// SetDelayBypass sets IsChecked with events off, bypassdelay has already done that work.
        /// </summary>
        private void delaybypass_Checked(object sender, RoutedEventArgs e)
        {
            if (enable_events)
            {
                bypassdelay(true);
                RaiseEvent();
            }
        }
        private void delaybypass_Unchecked(object sender, RoutedEventArgs e)
        {
            if (enable_events)
            {
                bypassdelay(false);
                RaiseEvent();
            }
        }

        /// <summary>
        /// The selected label is mapped back to a type, and hptype then assigns the same label to
        /// SelectedValue again.
        /// </summary>
        private void hpfilter_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)
            {
                hptype(XOverStringToXOverType(hpfilter.SelectedValue.ToString()));
                RaiseEvent();
            }
        }

        private void lpfilter_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)
            {
                lptype(XOverStringToXOverType(lpfilter.SelectedValue.ToString()));
                RaiseEvent();
            }
        }

        private void polarity_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)
            {
                pol(polarity.SelectedIndex);
                RaiseEvent();
            }
        }

        /// <summary>
        /// Raises TrimChanged with bare args; nothing from the fader or xover is set on them here.
        /// </summary>
        private void trimfader_ValueChanged(object sender, RoutedPropertyChangedEventArgs<double> e)
        {
            if (enable_events)
            {
                XOverParameterEventArgs2 eva = new XOverParameterEventArgs2(TrimChangedEvent);
                RaiseEvent(eva);
            }
        }

        /// <summary>
        /// Raises Parameter with the current xover attached, and only while enable_events is set.
        /// Each user-edit handler above ends with this call after its setter has updated xover.
        /// </summary>
        void RaiseEvent()
        {
            if (enable_events)
            {
                XOverParameterEventArgs eva = new XOverParameterEventArgs(ParameterEvent);
                eva.xover = xover;
                RaiseEvent(eva);
            }
        }

        void RaiseEvent2()
        {
            if (enable_events)
            {
                XOverParameterEventArgs2 eargs = new XOverParameterEventArgs2(ParameterEvent);
                RaiseEvent(eargs);
            }
        }

        /// <summary>
        /// The copy commands' CanExecute handlers always allow execution. The paste ones are
        /// enabled only while the clipboard holds data in the matching "XOVEREX" or "XOVERFILTER"
        /// format.
        /// </summary>
        public static RoutedCommand CopyXOverCommand = new RoutedCommand("CopyXOverCommand", typeof(EQControl));
        public void CopyXOverCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }
        public static RoutedCommand PasteXOverCommand = new RoutedCommand("PasteXOverCommand", typeof(EQControl));
        public void CopyXOverFilterCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }
        public static RoutedCommand CopyXOverFilterCommand = new RoutedCommand("CopyXOverFilterCommand", typeof(EQControl));
        public void CopyXOverCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }
        public void CopyXOverFilterCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }
        public void PasteXOverCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = Clipboard.ContainsData("XOVEREX");
        }
        public static RoutedCommand PasteXOverFilterCommand = new RoutedCommand("PasteXOverFilterCommand", typeof(EQControl));
        public void PasteXOverFilterCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = Clipboard.ContainsData("XOVERFILTER");
        }
        /// <summary>
        /// Only marks the command handled; the clipboard is read by pastexover_Click and
        /// pastexoverfilter_Click.
        /// </summary>
        public void PasteXOverCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }
        public void PasteXOverFilterCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        private void pastexover_Click(object sender, RoutedEventArgs e)
        {
            // Reads Marshal.SizeOf bytes of the "XOVEREX" data and rebuilds the struct through
            // unmanaged memory, the reverse of copyxover_Click. Both sides depend on the same
            // struct layout.
            MemoryStream m = (MemoryStream)Clipboard.GetData("XOVEREX");
            DSP.XOVEREXPARAMETER t = new DSP.XOVEREXPARAMETER();
            int size = System.Runtime.InteropServices.Marshal.SizeOf(t);
            byte[] buffer = new byte[size];
            m.Read(buffer, 0, size);
            IntPtr dataptr = System.Runtime.InteropServices.Marshal.AllocHGlobal(size);
            System.Runtime.InteropServices.Marshal.Copy(buffer, 0, dataptr, size);
            t = (DSP.XOVEREXPARAMETER)System.Runtime.InteropServices.Marshal.PtrToStructure(dataptr, typeof(DSP.XOVEREXPARAMETER));
            System.Runtime.InteropServices.Marshal.FreeHGlobal(dataptr);
            // Applies the pasted values through SetParameter, so enable_events is off and the
            // control handlers stay quiet while they are applied; RaiseEvent then reports the
            // whole pasted set at once.
            SetParameter(ref t);
            RaiseEvent();
        }

        /// <summary>
        /// The menu item's Tag picks the target: 0 means the high-pass filter and any other number
        /// the low-pass. Only the type and frequency from the pasted MXOVERFILTER are applied,
        /// through the private setters.
        /// </summary>
        private void pastexoverfilter_Click(object sender, RoutedEventArgs e)
        {
            MenuItem sendermenuitem = sender as MenuItem;
            int ftype = Int32.Parse(sendermenuitem.Tag.ToString());

            MemoryStream m = (MemoryStream)Clipboard.GetData("XOVERFILTER");
            DSP.MXOVERFILTER t = new DSP.MXOVERFILTER();
            int size = System.Runtime.InteropServices.Marshal.SizeOf(t);
            byte[] buffer = new byte[size];
            m.Read(buffer, 0, size);
            IntPtr dataptr = System.Runtime.InteropServices.Marshal.AllocHGlobal(size);
            System.Runtime.InteropServices.Marshal.Copy(buffer, 0, dataptr, size);
            t = (DSP.MXOVERFILTER)System.Runtime.InteropServices.Marshal.PtrToStructure(dataptr, typeof(DSP.MXOVERFILTER));
            System.Runtime.InteropServices.Marshal.FreeHGlobal(dataptr);
            if (ftype == 0)
            {
                hptype(t.type);
                hpfreq(t.freq);
            }
            else
            {
                lptype(t.type);
                lpfreq(t.freq);
            }
            RaiseEvent();
        }

        /// <summary>
        /// Marshals the current xover through unmanaged memory into a byte buffer of Marshal.SizeOf
        /// length and puts it on the clipboard under "XOVEREX". That is the format pastexover_Click
        /// and PasteXOverCommandCanExecute look for.
        /// </summary>
        private void copyxover_Click(object sender, RoutedEventArgs e)
        {
            DSP.XOVEREXPARAMETER t = new DSP.XOVEREXPARAMETER();
            t = xover;
            int size = System.Runtime.InteropServices.Marshal.SizeOf(t);
            byte[] buffer = new byte[size];
            MemoryStream m = new MemoryStream(size);
            IntPtr dataptr = System.Runtime.InteropServices.Marshal.AllocHGlobal(size);
            System.Runtime.InteropServices.Marshal.StructureToPtr(t, dataptr, true);
            System.Runtime.InteropServices.Marshal.Copy(dataptr, buffer, 0, size);
            System.Runtime.InteropServices.Marshal.FreeHGlobal(dataptr);
            m.Write(buffer, 0, size);
            Clipboard.SetData("XOVEREX", m);
        }

        /// <summary>
        /// Same Tag convention as pastexoverfilter_Click: 0 copies the high-pass type and
        /// frequency, and any other value copies the low-pass ones, as an MXOVERFILTER under
        /// "XOVERFILTER".
        /// </summary>
        private void copyxoverfilter_Click(object sender, RoutedEventArgs e)
        {
            MenuItem sendermenuitem = sender as MenuItem;
            int ftype = Int32.Parse(sendermenuitem.Tag.ToString());

            DSP.MXOVERFILTER t = new DSP.MXOVERFILTER();
            if (ftype == 0)
            {
                t.type = xover.xover.hipass.type;
                t.freq = xover.xover.hipass.freq;
            }
            else
            {
                t.type = xover.xover.lopass.type;
                t.freq = xover.xover.lopass.freq;
            }
            int size = System.Runtime.InteropServices.Marshal.SizeOf(t);
            byte[] buffer = new byte[size];
            MemoryStream m = new MemoryStream(size);
            IntPtr dataptr = System.Runtime.InteropServices.Marshal.AllocHGlobal(size);
            System.Runtime.InteropServices.Marshal.StructureToPtr(t, dataptr, true);
            System.Runtime.InteropServices.Marshal.Copy(dataptr, buffer, 0, size);
            System.Runtime.InteropServices.Marshal.FreeHGlobal(dataptr);
            m.Write(buffer, 0, size);
            Clipboard.SetData("XOVERFILTER", m);
        }
    }
}
