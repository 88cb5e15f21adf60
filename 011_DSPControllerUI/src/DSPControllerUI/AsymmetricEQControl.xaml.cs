/*
 * A WPF user control edits one equaliser band held in a private ASYMMETRICEQPARAMETER value and
 * reports each user edit as a bubbling Parameter routed event that carries that value. Host code
 * pushes values in through SetParameter or the single-field Set methods. These clear enable_events
 * around the private per-field setters, so the control changes those setters make do not come back
 * to the host as events. Text-box handlers parse the box text, step or clamp the value, store it
 * through the same setters and then raise the event. The private type setter rearranges grid rows,
 * labels and visibility for each filter type. Copy and paste move the whole parameter through the
 * clipboard as raw marshalled bytes under the data format named by Format.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Input;
using System.Windows.Media.Animation;
using DSP;

using System.IO;
using System.Runtime.InteropServices;
using  System.Globalization;

namespace DSPControllerUI
{
    public partial class AsymmetricEQControl : UserControl
    {
        /// <summary>
        /// Builds a plain number from the start of the text and then parses it with the invariant
        /// culture. Digits and points are collected, commas become points, spaces are skipped, and
        /// collection stops at the first 'k' or 'K' (which marks kilohertz) or at any other
        /// character. For example, "1,5 kHz" collects "1.5", sees 'k' and gives 1.5 × 1000 = 1500,
        /// while "440 Hz" stops at 'H' and gives 440. If nothing parsable is collected, as with an
        /// empty string, it returns false with ival 0.
        /// </summary>
        private bool GetFreqFromString(ref string s, out int ival)
        {
            ival = 0;
            int is_kHz = 0;
            int dotcount = 0;
            string str = "";
            char c;
            for(int i = 0;i < s.Length;i++)
            {
                c = s[i];
                if((c >= '0' && c <= '9') || (c == '.') || (c == ','))
                {
                    if(c == ',') str += '.';
                    else str += c;
                }
                else if((c == '.') || (c == ','))
                {
                    if(dotcount == 0)
                    {
                        str += '.';
                        dotcount = 1;
                    }
                }
                else if((c == 'k') || (c == 'K'))
                {
                    is_kHz = 1;
                    break;
                }
                else if(c != ' ') break;
            }
            float val = 0.0f;
            // Commas were already turned into points above, so a grouped number such as "1,000"
            // reaches TryParse as "1.000" and reads as 1.
            if(float.TryParse(str, NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out val))
            {
                if(is_kHz == 1) val *= 1000.0f;
                // A minus sign is never collected, so the value cannot be negative here, and
                // adding 0.5 before truncation rounds to the nearest whole hertz: 1234.6 becomes
                // 1235 and 1234.4 becomes 1234.
                ival = (int)(val + 0.5f);
                return true;
            }
            return false;
        }
        /// <summary>
        /// Works like the frequency parser but keeps '-' so negative gains survive, and it has no
        /// kilohertz step. Collection stops at the first character that is not a digit, point,
        /// comma, minus or space, so "-3.5 dB" yields -3.5. A misplaced minus such as "3-" makes
        /// TryParse fail, and the method returns false.
        /// </summary>
        private bool GetGainFromString(ref string s, out float fval)
        {
            fval = 0.0f;
            string str = "";
            char c;
            for(int i = 0;i < s.Length;i++)
            {
                c = s[i];
                if((c >= '0' && c <= '9') || (c == '.') || (c == ',') || (c == '-'))
                {
                    if(c == ',') str += '.';
                    else str += c;
                }
                else if(c != ' ') break;
            }
            return float.TryParse(str, NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out fval);
        }

        /// <summary>
        /// The event bubbles, so any ancestor can handle edits from several of these controls in
        /// one place; the args carry the current eq.
        /// </summary>
        public static RoutedEvent ParameterEvent = EventManager.RegisterRoutedEvent("Parameter", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(AsymmetricEQControl));
        /// <summary>
        /// The change callback pushes each new caption into the eqlabel content.
        /// </summary>
        public static readonly DependencyProperty CaptionProperty = DependencyProperty.Register("Caption", typeof(string), typeof(AsymmetricEQControl), new FrameworkPropertyMetadata(ChangeCaption));
        /// <summary>
        /// Format names the clipboard data format used by copy and paste, and it picks the
        /// context-menu wording; it defaults to "MASTEREQ".
        /// </summary>
        public static readonly DependencyProperty FormatProperty = DependencyProperty.Register("Format", typeof(string), typeof(AsymmetricEQControl), new FrameworkPropertyMetadata("MASTEREQ"));
        /// <summary>
        /// Written by bypass() as the inverse of eq.bypass; this class never reads it back.
        /// </summary>
        public static readonly DependencyProperty IsNotBypassedProperty = DependencyProperty.Register("IsNotBypassed", typeof(bool), typeof(AsymmetricEQControl), new FrameworkPropertyMetadata());
        public static readonly DependencyProperty AllpassProperty = DependencyProperty.Register("Allpass", typeof(bool), typeof(AsymmetricEQControl), new FrameworkPropertyMetadata());

        public static RoutedCommand CopyEQFilterCommand = new RoutedCommand("CopyEQFilterCommand", typeof(AsymmetricEQControl));
        public static RoutedCommand PasteEQFilterCommand = new RoutedCommand("PasteEQFilterCommand", typeof(AsymmetricEQControl));

        /// <summary>
        /// Holds the band's current state. Every private setter writes its field here first and
        /// then refreshes its control, and RaiseEvent sends this value out.
        /// </summary>
        private ASYMMETRICEQPARAMETER eq;
        /// <summary>
        /// Stays false until the control has loaded, so values set during construction raise no
        /// Parameter event. The public Set methods also clear it for the duration of their update.
        /// </summary>
        private bool enable_events;

        /// <summary>
        /// The order of these items gives the combo indexes. The strings must match the cases in
        /// selectEntry and convertEntryToFiter, because both compare items by text.
        /// </summary>
        public AsymmetricEQControl()
        {
            InitializeComponent();
            eqfilter.Items.Add("PEQ");
            eqfilter.Items.Add("Loshelv");
            eqfilter.Items.Add("LoshelvQ");
            eqfilter.Items.Add("Hishelv");
            eqfilter.Items.Add("HishelvQ");
            eqfilter.Items.Add("Hipass");
            eqfilter.Items.Add("Lopass");
            eqfilter.Items.Add("Notch");
            eqfilter.Items.Add("Asymmetric");
        }

        /// <summary>
        /// From this point on, user edits raise Parameter events.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            enable_events = true;
        }

        public event RoutedEventHandler Parameter
        {
            add { AddHandler(ParameterEvent, value); }
            remove { RemoveHandler(ParameterEvent, value); }
        }

        public string Caption
        {
            get { return (string)GetValue(CaptionProperty); }
            set { SetValue(CaptionProperty, value); }
        }

        /// <summary>
        /// A static callback, so the owning instance is recovered from the source object.
        /// </summary>
        public static void ChangeCaption(DependencyObject source, DependencyPropertyChangedEventArgs e)
        {
            (source as AsymmetricEQControl).UpdateCaption(e.NewValue.ToString());
        }

        /// <summary>
        /// Assigning Caption the value it already holds raises no further property change, so this
        /// does not loop back into ChangeCaption.
        /// </summary>
        private void UpdateCaption(string caption)
        {
            Caption = caption;
            eqlabel.Content = Caption;
        }

        public string Format
        {
            get { return (string)GetValue(FormatProperty); }
            set { SetValue(FormatProperty, value); }
        }

        public bool IsNotBypassed
        {
            get { return (bool)GetValue(IsNotBypassedProperty); }
            set { SetValue(IsNotBypassedProperty, value); }
        }

        public bool Allpass
        {
            get { return (bool)GetValue(AllpassProperty); }
            set { SetValue(AllpassProperty, value); }
        }

        /// <summary>
        /// type() runs first because the later setters read eq.type. q1 and q2 cap Q at 2 only for
        /// some types, and slope() toggles Q visibility only for the pass types. type() may itself
        /// default the slope to 6 dB when the stored slope is NONE, but slope(eq.slope) later
        /// applies the incoming value.
        /// </summary>
        public void SetParameter(ref ASYMMETRICEQPARAMETER eq)
        {
            enable_events = false;
            type(eq.type);
            q1(eq.quality1);
            q2(eq.quality2);
            gain(eq.gain);
            freq1(eq.freq1);
            freq2(eq.freq2);
            slope(eq.slope);
            bypass(eq.bypass);
            // Callers may invoke SetParameter directly, so events are re-enabled here
            enable_events = true; 
        }

        /// <summary>
        /// Each single-field setter follows the same pattern: it suppresses events, updates one
        /// field and its control, then re-enables events.
        /// </summary>
        public void SetSlope(SLOPE_TYPES ival)
        {
            enable_events = false;
            slope(ival);
            enable_events = true;
        }

        public void SetFreq1(float fval)
        {
            enable_events = false;
            freq1(fval);
            enable_events = true;
        }
        public void SetFreq2(float fval)
        {
            enable_events = false;
            freq2(fval);
            enable_events = true;
        }
        public void SetQ1(float fval)
        {
            enable_events = false;
            q1(fval);
            enable_events = true;
        }
        public void SetQ2(float fval)
        {
            enable_events = false;
            q2(fval); 
            enable_events = true;
        }
        public void SetGain(float fval)
        {
            enable_events = false;
            gain(fval);
            enable_events = true;
        }
        public void SetType(FILTERTYPES ival)
        {
            enable_events = false;
            type(ival);
            enable_events = true;
        }

        /// <summary>
        /// The enum value minus one becomes the combo index, so the enum value 1 selects the first
        /// entry. Changing SelectedIndex fires eqslope_SelectionChanged, which calls slope() again
        /// and then RaiseEvent. That event is suppressed whenever enable_events is false.
        /// </summary>
        private void slope(SLOPE_TYPES ival)
        {
            eq.slope = ival;
            eqslope.SelectedIndex = (int)ival - 1;

            // For the pass and allpass types, a 6 dB slope hides the Q box and a 12 dB slope shows
            // it. Other slope values leave its visibility unchanged.
            if (eq.type == FILTERTYPES.ALLPASS
                || eq.type == FILTERTYPES.LOPASS
                || eq.type == FILTERTYPES.HIPASS)
            {
                if (eq.slope == SLOPE_TYPES.SIX_DB_SLOPE)
                {
                    qlabel1.Visibility = eqq1.Visibility = System.Windows.Visibility.Hidden;
                }
                else if (eq.slope == SLOPE_TYPES.TWELVE_DB_SLOPE)
                {
                    qlabel1.Visibility = eqq1.Visibility = System.Windows.Visibility.Visible;
                }
            }
        }

        /// <summary>
        /// Selects the combo entry whose text matches the type, or clears the selection for an
        /// unknown value. The resulting SelectionChanged only re-enters type() when enable_events
        /// is true.
        /// </summary>
        private void selectEntry(FILTERTYPES ival)
        {
            switch (ival)
            {
                case FILTERTYPES.PEQ:
                    eqfilter.SelectedValue = "PEQ";
                    break;
                case FILTERTYPES.LOSHELV:
                    eqfilter.SelectedValue = "Loshelv";
                    break;
                case FILTERTYPES.HISHELV:
                    eqfilter.SelectedValue = "Hishelv";
                    break;
                case FILTERTYPES.HIPASS:
                    eqfilter.SelectedValue = "Hipass";
                    break;
                case FILTERTYPES.LOPASS:
                    eqfilter.SelectedValue = "Lopass";
                    break;
                case FILTERTYPES.ALLPASS:
                    eqfilter.SelectedValue = "Allpass";
                    break;
                case FILTERTYPES.NOTCH:
                    eqfilter.SelectedValue = "Notch";
                    break;
                case FILTERTYPES.LOSHELVQ:
                    eqfilter.SelectedValue = "LoshelvQ";
                    break;
                case FILTERTYPES.HISHELVQ:
                    eqfilter.SelectedValue = "HishelvQ";
                    break;
                case FILTERTYPES.ASYMMETRIC:
                    eqfilter.SelectedValue = "Asymmetric";
                    break;
                default:
                    eqfilter.SelectedIndex = -1;
                    break;
            }
        }

        /// <summary>
        /// Maps the selected combo text back to a filter type. Unrecognised text returns false and
        /// leaves ft unchanged.
        /// </summary>
        private bool convertEntryToFiter(ref FILTERTYPES ft)
        {
            string item = eqfilter.SelectedItem.ToString();
            switch (item)
            {
                case "PEQ":
                    ft = FILTERTYPES.PEQ;
                    return true;
                case "Loshelv":
                    ft = FILTERTYPES.LOSHELV;
                    return true;
                case "Hishelv":
                    ft = FILTERTYPES.HISHELV;
                    return true;
                case "Hipass":
                    ft = FILTERTYPES.HIPASS;
                    return true;
                case "Lopass":
                    ft = FILTERTYPES.LOPASS;
                    return true;
                case "Allpass":
                    ft = FILTERTYPES.ALLPASS;
                    return true;
                case "Notch":
                    ft = FILTERTYPES.NOTCH;
                    return true;
                case "LoshelvQ":
                    ft = FILTERTYPES.LOSHELVQ;
                    return true;
                case "HishelvQ":
                    ft = FILTERTYPES.HISHELVQ;
                    return true;
                case "Asymmetric":
                    ft = FILTERTYPES.ASYMMETRIC;
                    return true;
                default:
                    break;
            }
            return false;
        }

        /// <summary>
        /// Stores the type, syncs the combo, and then lays out the grid for that type: it sets row
        /// heights, visibility of each label and box pair, and the rows the moved controls sit in.
        /// </summary>
        private void type(FILTERTYPES ival)
        {
            eq.type = ival;
            selectEntry(eq.type);

            // Labels are reset first so that only the asymmetric case shows the numbered "Q1" and
            // "FREQ1".
            qlabel1.Content = "Q";
            freqlabel1.Content = "FREQ";
            // Rows 9 to 12 get height only for the asymmetric type, where Q1 is moved into rows 9
            // and 10. For every other type these rows collapse to zero height.
            if(eq.type == FILTERTYPES.ASYMMETRIC)
            {
                RowDefinitionCollection rowdefs = LayoutRoot.RowDefinitions;
                rowdefs[9].Height = new GridLength(10);
                rowdefs[10].Height = new GridLength(20);
                rowdefs[11].Height = new GridLength(10);
                rowdefs[12].Height = new GridLength(20);
            }
            else
            {
                RowDefinitionCollection rowdefs = LayoutRoot.RowDefinitions;
                rowdefs[9].Height = new GridLength(0);
                rowdefs[10].Height = new GridLength(0);
                rowdefs[11].Height = new GridLength(0);
                rowdefs[12].Height = new GridLength(0);
            }

            switch (eq.type)
            {
                // For allpass, the slope combo is relabelled as filter order, and every box except
                // frequency and order is hidden.
                case FILTERTYPES.ALLPASS:
                    {
                        slopelabel.Content = "ORDER";
                        eqslope.Items[0] = "first";
                        eqslope.Items[1] = "second";
                        gainlabel.Visibility = eqgain.Visibility = System.Windows.Visibility.Hidden;
                        qlabel1.Visibility = eqq1.Visibility = System.Windows.Visibility.Hidden;
                        qlabel2.Visibility = eqq2.Visibility = System.Windows.Visibility.Hidden;
                        eqslope.Visibility = System.Windows.Visibility.Visible;
                        freqlabel2.Visibility = eqfreq2.Visibility = System.Windows.Visibility.Hidden;

                        Grid.SetRow(eqslope, 4); Grid.SetRow(slopelabel, 3);

                        // A NONE slope defaults to 6 dB, which also selects the first combo entry.
                        // Q is capped at 2 in the stored value only.
                        if (eq.slope == SLOPE_TYPES.NONE) slope(SLOPE_TYPES.SIX_DB_SLOPE);
                        if (eq.quality1 > 2.0f) 
                        {
                            eq.quality1 = 2.0f;
                        }
                    }
                    break;

                // Low-pass and high-pass hide gain, and show Q only at the 12 dB slope. The slope
                // combo sits in rows 3 and 4, above the frequency box.
                case FILTERTYPES.LOPASS:
                case FILTERTYPES.HIPASS:
                    {
                        slopelabel.Content = "SLOPE";
                        eqslope.Items[0] = "6dB/Oct";
                        eqslope.Items[1] = "12dB/Oct";
                        if (eq.slope == SLOPE_TYPES.NONE) slope(SLOPE_TYPES.SIX_DB_SLOPE);
                        gainlabel.Visibility = eqgain.Visibility = System.Windows.Visibility.Hidden;

                        if (eq.slope == SLOPE_TYPES.TWELVE_DB_SLOPE)
                            qlabel1.Visibility = eqq1.Visibility = System.Windows.Visibility.Visible;
                        else qlabel1.Visibility = eqq1.Visibility = System.Windows.Visibility.Hidden;

                        slopelabel.Visibility = eqslope.Visibility = System.Windows.Visibility.Visible;
                        qlabel2.Visibility = eqq2.Visibility = System.Windows.Visibility.Hidden;
                        freqlabel2.Visibility = eqfreq2.Visibility = System.Windows.Visibility.Hidden;

                        Grid.SetRow(eqslope, 4); Grid.SetRow(slopelabel, 3);
                        Grid.SetRow(eqfreq1, 6); Grid.SetRow(freqlabel1, 5);

                    }
                    break;

                // Shelves show gain and slope but no Q. The slope combo takes rows 7 and 8, where
                // the Q box sits for a peaking filter.
                case FILTERTYPES.LOSHELV:
                case FILTERTYPES.HISHELV:
                    {
                        slopelabel.Content = "SLOPE";
                        eqslope.Items[0] = "6dB/Oct";
                        eqslope.Items[1] = "12dB/Oct";
                        if (eq.slope == SLOPE_TYPES.NONE) slope(SLOPE_TYPES.SIX_DB_SLOPE);
                        gainlabel.Visibility = eqgain.Visibility = System.Windows.Visibility.Visible;
                        qlabel1.Visibility = eqq1.Visibility = System.Windows.Visibility.Hidden;
                        slopelabel.Visibility = eqslope.Visibility = System.Windows.Visibility.Visible;
                        qlabel2.Visibility = eqq2.Visibility = System.Windows.Visibility.Hidden;
                        freqlabel2.Visibility = eqfreq2.Visibility = System.Windows.Visibility.Hidden;

                        Grid.SetRow(eqslope, 8); Grid.SetRow(slopelabel, 7);
                        Grid.SetRow(eqfreq1, 6); Grid.SetRow(freqlabel1, 5);

                        if (eq.quality1 > 2.0f)
                        {
                            eq.quality1 = 2f;
                        } 

                    }
                    break;

                // A peaking filter hides the slope combo but leaves eq.slope as it is. Q sits
                // below frequency in rows 7 and 8.
                case FILTERTYPES.PEQ:
                    {
                        slopelabel.Content = "SLOPE";
                        eqslope.Items[0] = "6dB/Oct";
                        eqslope.Items[1] = "12dB/Oct";
                        gainlabel.Visibility = eqgain.Visibility = System.Windows.Visibility.Visible;
                        qlabel1.Visibility = eqq1.Visibility = System.Windows.Visibility.Visible;
                        slopelabel.Visibility = eqslope.Visibility = System.Windows.Visibility.Hidden;
                        qlabel2.Visibility = eqq2.Visibility = System.Windows.Visibility.Hidden;
                        freqlabel2.Visibility = eqfreq2.Visibility = System.Windows.Visibility.Hidden;

                        Grid.SetRow(eqfreq1, 6); Grid.SetRow(freqlabel1, 5);
                        Grid.SetRow(eqq1, 8); Grid.SetRow(qlabel1, 7);
                    }
                    break;

                // With gain hidden, frequency moves up to rows 3 and 4 and Q follows in rows 5 and
                // 6.
                case FILTERTYPES.NOTCH:
                    {
                        gainlabel.Visibility = eqgain.Visibility = System.Windows.Visibility.Hidden;
                        qlabel1.Visibility = eqq1.Visibility = System.Windows.Visibility.Visible;
                        slopelabel.Visibility = eqslope.Visibility = System.Windows.Visibility.Hidden;
                        qlabel2.Visibility = eqq2.Visibility = System.Windows.Visibility.Hidden;
                        freqlabel2.Visibility = eqfreq2.Visibility = System.Windows.Visibility.Hidden;

                        Grid.SetRow(eqfreq1, 4); Grid.SetRow(freqlabel1, 3);
                        Grid.SetRow(eqq1, 6); Grid.SetRow(qlabel1, 5);
                    }
                    break;

                // Asymmetric is the only type showing both frequencies and both Q boxes. Gain goes
                // to rows 3 and 4, and Q1 goes to rows 9 and 10.
                case FILTERTYPES.ASYMMETRIC:
                    {
                        gainlabel.Visibility = eqgain.Visibility = System.Windows.Visibility.Visible;
                        qlabel1.Visibility = eqq1.Visibility = System.Windows.Visibility.Visible;
                        slopelabel.Visibility = eqslope.Visibility = System.Windows.Visibility.Hidden;
                        qlabel2.Visibility = eqq2.Visibility = System.Windows.Visibility.Visible;
                        freqlabel2.Visibility = eqfreq2.Visibility = System.Windows.Visibility.Visible;

                        Grid.SetRow(eqgain, 4); Grid.SetRow(gainlabel, 3);
                        Grid.SetRow(freqlabel1, 5); Grid.SetRow(eqfreq1, 6);
                        Grid.SetRow(eqq1, 10); Grid.SetRow(qlabel1, 9);

                        qlabel1.Content = "Q1";
                        freqlabel1.Content = "FREQ1";
                    }
                    break;

                // The Q-variant shelves show gain and Q1 but no slope, using the same rows as a
                // peaking filter.
                case FILTERTYPES.LOSHELVQ:
                case FILTERTYPES.HISHELVQ:
                    {
                        gainlabel.Visibility = eqgain.Visibility = System.Windows.Visibility.Visible;
                        qlabel1.Visibility = eqq1.Visibility = System.Windows.Visibility.Visible;
                        slopelabel.Visibility = eqslope.Visibility = System.Windows.Visibility.Hidden;
                        qlabel2.Visibility = eqq2.Visibility = System.Windows.Visibility.Hidden;
                        freqlabel2.Visibility = eqfreq2.Visibility = System.Windows.Visibility.Hidden;

                        Grid.SetRow(eqq1, 8); Grid.SetRow(qlabel1, 7);
                        Grid.SetRow(eqfreq1, 6); Grid.SetRow(freqlabel1, 5);
                    }
                    break;

                default:
                    break;
            }

        }

        /// <summary>
        /// Keeps the exact float in eq but shows the rounded whole number followed by " Hz". For
        /// example, 999.6 shows as "1000 Hz", which GetFreqFromString later reads back as 1000.
        /// </summary>
        private void freq1(float fval)
        {
            int ival = (int)(fval + 0.5f);
            eq.freq1 = fval;
            int is_kHz = 0;
            string str = (ival).ToString(CultureInfo.InvariantCulture);
            if (is_kHz == 1)str += " kHz"; else str += " Hz";
            eqfreq1.Text = str;
        }
        /// <summary>
        /// Same as freq1, for the second frequency and its box.
        /// </summary>
        private void freq2(float fval)
        {
            int ival = (int)(fval + 0.5f);
            eq.freq2 = fval;
            int is_kHz = 0;
            string str = (ival).ToString(CultureInfo.InvariantCulture);
            if (is_kHz == 1) str += " kHz"; else str += " Hz";
            eqfreq2.Text = str;
        }

        /// <summary>
        /// Gain is shown with one decimal and a " dB" suffix, so -3.14 appears as "-3.1 dB".
        /// GetGainFromString stops at the 'd' when reading it back.
        /// </summary>
        private void gain(float fval)
        {
            eq.gain = fval;
            string str = eq.gain.ToString("F01", CultureInfo.InvariantCulture) + " dB";
            eqgain.Text = str;
        }

        /// <summary>
        /// Q is capped at 2 for 12 dB low-pass or high-pass, asymmetric, and the Q shelves. Other
        /// types keep values up to the handlers' limit of 40. For example, 5 becomes "2.00" for a Q
        /// shelf but stays "5.00" for a peaking filter. The cap reads the current eq.type and
        /// eq.slope.
        /// </summary>
        private void q1(float fval)
        {
            eq.quality1 = fval;
            if ((((eq.type == FILTERTYPES.LOPASS) || (eq.type == FILTERTYPES.HIPASS)) && (eq.slope == SLOPE_TYPES.TWELVE_DB_SLOPE)) || ((eq.type == FILTERTYPES.ASYMMETRIC) || (eq.type == FILTERTYPES.LOSHELVQ) || (eq.type == FILTERTYPES.HISHELVQ)))
            {
                if (eq.quality1 > 2.0f)
                    eq.quality1 = 2.0f;
            }
            string str = eq.quality1.ToString("F02", CultureInfo.InvariantCulture);
            eqq1.Text = str;
        }

        /// <summary>
        /// Applies the same cap rule as q1, to the second Q.
        /// </summary>
        private void q2(float fval)
        {
            eq.quality2 = fval;
            if ((((eq.type == FILTERTYPES.LOPASS) || (eq.type == FILTERTYPES.HIPASS)) && (eq.slope == SLOPE_TYPES.TWELVE_DB_SLOPE)) || ((eq.type == FILTERTYPES.ASYMMETRIC) || (eq.type == FILTERTYPES.LOSHELVQ) || (eq.type == FILTERTYPES.HISHELVQ)))
            {
                if (eq.quality2 > 2.0f)
                    eq.quality2 = 2.0f;
            }
            string str = eq.quality2.ToString("F02", CultureInfo.InvariantCulture);
            eqq2.Text = str;
        }

        /// <summary>
        /// Setting IsChecked to a new value fires the Checked or Unchecked handler. That handler
        /// calls bypass() again and RaiseEvent, and the event goes out only when enable_events is
        /// true.
        /// </summary>
        private void bypass(bool ival)
        {
            eq.bypass = ival;
            eqbypass.IsChecked = eq.bypass;
            IsNotBypassed = !eq.bypass;
        }

        /// <summary>
        /// Steps the typed frequency down by 1 Hz and clamps it to 20 to 20000. It then keeps freq1
        /// at or below freq2. For asymmetric, freq1 stops at freq2. For other types, freq2 is
        /// pushed up to match: with freq2 = 1000 and text "1500 Hz", the result is 1499 for both.
        /// If the text does not parse, the box is restored from eq.freq1.
        /// </summary>
        private void eqfreq1_ValueDown(object sender, RoutedEventArgs e)
        {
            int ival;
            string str = eqfreq1.Text;
            if (GetFreqFromString(ref str, out ival))
            {
                ival--;
                if (ival < 20) ival = 20;
                else if (ival > 20000) ival = 20000;
                float val = (float)ival;
                if (eq.type == FILTERTYPES.ASYMMETRIC)
                {
                    if (val > eq.freq2) val = eq.freq2;
                }
                else
                {
                    if (val > eq.freq2) eq.freq2 = val;
                }
                freq1(val);
                RaiseEvent();
            }
            else
                freq1(eq.freq1);
        }

        /// <summary>
        /// Same as ValueDown, but steps up by 1 Hz.
        /// </summary>
        private void eqfreq1_ValueUp(object sender, RoutedEventArgs e)
        {
            int ival;
            string str = eqfreq1.Text;
            if (GetFreqFromString(ref str, out ival))
            {
                ival++;
                if (ival < 20) ival = 20;
                else if (ival > 20000) ival = 20000;
                float val = (float)ival;
                if (eq.type == FILTERTYPES.ASYMMETRIC)
                {
                    if (val > eq.freq2) val = eq.freq2;
                }
                else
                {
                    if (val > eq.freq2) eq.freq2 = val;
                }
                freq1(val);
                RaiseEvent();
            }
            else
                freq1(eq.freq1);
        }

        /// <summary>
        /// Takes the typed value as is, with clamping and the same ordering rule. For example, "2k"
        /// gives 2000 and "50000" gives 20000.
        /// </summary>
        private void eqfreq1_ValueChanged(object sender, RoutedEventArgs e)
        {
            int ival;
            string str = eqfreq1.Text;
            if (GetFreqFromString(ref str, out ival))
            {
                if (ival < 20) ival = 20;
                else if (ival > 20000) ival = 20000;
                float val = (float)ival;
                if (eq.type == FILTERTYPES.ASYMMETRIC)
                {
                    if (val > eq.freq2) val = eq.freq2;
                }
                else
                {
                    if (val > eq.freq2) eq.freq2 = val;
                }
                freq1(val);
                RaiseEvent();
            }
            else
                freq1(eq.freq1);
        }

        /// <summary>
        /// Discards the edit by rewriting the box from the stored value.
        /// </summary>
        private void eqfreq1_ValueCancelled(object sender, RoutedEventArgs e)
        {
            freq1(eq.freq1);
        }

        /// <summary>
        /// Mirrors the freq1 handlers, keeping freq2 at or above freq1. For asymmetric with freq1 =
        /// 500, typing 300 gives 500. For other types, freq1 is pulled down to the new freq2
        /// instead.
        /// </summary>
        private void eqfreq2_ValueDown(object sender, RoutedEventArgs e)
        {
            int ival;
            string str = eqfreq2.Text;
            if (GetFreqFromString(ref str, out ival))
            {
                ival--;
                if (ival < 20) ival = 20;
                else if (ival > 20000) ival = 20000;
                float val = (float)ival;
                if (eq.type == FILTERTYPES.ASYMMETRIC)
                {
                    if (val < eq.freq1) val = eq.freq1;
                }
                else
                {
                    if (val < eq.freq1) eq.freq1 = val;
                }
                freq2(val);
                RaiseEvent();
            }
            else
                freq2(eq.freq2);
        }

        private void eqfreq2_ValueUp(object sender, RoutedEventArgs e)
        {
            int ival;
            string str = eqfreq2.Text;
            if (GetFreqFromString(ref str, out ival))
            {
                ival++;
                if (ival < 20) ival = 20;
                else if (ival > 20000) ival = 20000;
                float val = (float)ival;
                if (eq.type == FILTERTYPES.ASYMMETRIC)
                {
                    if (val < eq.freq1) val = eq.freq1;
                }
                else
                {
                    if (val < eq.freq1) eq.freq1 = val;
                }
                freq2(val);
                RaiseEvent();
            }
            else
                freq2(eq.freq2);
        }
        private void eqfreq2_ValueChanged(object sender, RoutedEventArgs e)
        {
            int ival;
            string str = eqfreq2.Text;
            if (GetFreqFromString(ref str, out ival))
            {
                if (ival < 20) ival = 20;
                else if (ival > 20000) ival = 20000;
                float val = (float)ival;
                if (eq.type == FILTERTYPES.ASYMMETRIC)
                {
                    if (val < eq.freq1) val = eq.freq1;
                }
                else
                {
                    if (val < eq.freq1) eq.freq1 = val;
                }
                freq2(val);
                RaiseEvent();
            }
            else
                freq2(eq.freq2);
        }

        private void eqfreq2_ValueCancelled(object sender, RoutedEventArgs e)
        {
            freq2(eq.freq2);
        }

        /// <summary>
        /// Steps gain down by 0.1 dB and clamps it to -80 to 12 dB. An unparsable box is restored
        /// from eq.gain.
        /// </summary>
        private void eqgain_ValueDown(object sender, RoutedEventArgs e)
        {
            float fval;
            string str = eqgain.Text;
            if (GetGainFromString(ref str, out fval))
            {
                fval -= 0.1f;
                if (fval < -80.0f) fval = -80.0f;
                else if (fval > 12.0f) fval = 12.0f;
                gain(fval);
                RaiseEvent();
            }
            else
                gain(eq.gain);
        }

        /// <summary>
        /// Steps gain up by 0.1 dB. Starting from "12.0 dB", the result is 12.1, which clamps back
        /// to 12.
        /// </summary>
        private void eqgain_ValueUp(object sender, RoutedEventArgs e)
        {
            float fval;
            string str = eqgain.Text;
            if (GetGainFromString(ref str, out fval))
            {
                fval += 0.1f;
                if (fval < -80.0f) fval = -80.0f;
                else if (fval > 12.0f) fval = 12.0f;
                gain(fval);
                RaiseEvent();
            }
            else
                gain(eq.gain);
        }

        /// <summary>
        /// Takes the typed gain as is, with the same -80 to 12 dB clamp. For example, "-100"
        /// becomes -80.
        /// </summary>
        private void eqgain_ValueChanged(object sender, RoutedEventArgs e)
        {
            float fval;
            string str = eqgain.Text;
            if (GetGainFromString(ref str, out fval))
            {
                if (fval < -80.0f) fval = -80.0f;
                else if (fval > 12.0f) fval = 12.0f;
                gain(fval);
                RaiseEvent();
            }
            else
                gain(eq.gain);
        }

        private void eqgain_ValueCancelled(object sender, RoutedEventArgs e)
        {
            gain(eq.gain);
        }

        /// <summary>
        /// Steps Q down by 0.01 and clamps it to 0.4 to 40. For example, "0.40" gives 0.39, which
        /// becomes 0.4. q1 may then cap the value further at 2, depending on type and slope.
        /// </summary>
        private void eqq1_ValueDown(object sender, RoutedEventArgs e)
        {
            float fval;
            string str = eqq1.Text.Replace(',', '.');
            // Q boxes hold plain numbers, so they are parsed with the invariant culture once a
            // comma has become a decimal point.
            if (float.TryParse(str, NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out fval))
            {
                fval -= 0.01f;
                if (fval < 0.4) fval = 0.4f;
                else if (fval > 40) fval = 40f;
                q1(fval);
                RaiseEvent();
            }
            else
                q1(eq.quality1);
        }

        /// <summary>
        /// Steps Q1 up by 0.01, with the same 0.4 to 40 clamp and q1 cap.
        /// </summary>
        private void eqq1_ValueUp(object sender, RoutedEventArgs e)
        {
            float fval;
            string str = eqq1.Text.Replace(',', '.');
            if (float.TryParse(str, NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out fval))
            {
                fval += 0.01f;
                if (fval < 0.4) fval = 0.4f;
                else if (fval > 40) fval = 40f;
                q1(fval);
                RaiseEvent();
            }
            else
                q1(eq.quality1);
        }

        /// <summary>
        /// Takes the typed Q1 as is. For example, "100" clamps to 40, and then becomes 2 if the
        /// type's cap applies.
        /// </summary>
        private void eqq1_ValueChanged(object sender, RoutedEventArgs e)
        {
            float fval;
            string str = eqq1.Text.Replace(',', '.');
            if (float.TryParse(str, NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out fval))
            {
                if (fval < 0.4) fval = 0.4f;
                else if (fval > 40) fval = 40f;
                q1(fval);
                RaiseEvent();
            }
            else
                q1(eq.quality1);
        }

        private void eqq1_ValueCancelled(object sender, RoutedEventArgs e)
        {
            q1(eq.quality1);
        }

        /// <summary>
        /// These Q2 handlers repeat the Q1 stepping, clamping and restore logic against
        /// eq.quality2.
        /// </summary>
        private void eqq2_ValueDown(object sender, RoutedEventArgs e)
        {
            float fval;
            string str = eqq2.Text.Replace(',', '.');
            if (float.TryParse(str, NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out fval))
            {
                fval -= 0.01f;
                if (fval < 0.4) fval = 0.4f;
                else if (fval > 40) fval = 40f;
                q2(fval);
                RaiseEvent();
            }
            else
                q2(eq.quality2);
        }

        private void eqq2_ValueUp(object sender, RoutedEventArgs e)
        {
            float fval;
            string str = eqq2.Text.Replace(',', '.');
            if (float.TryParse(str, NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out fval))
            {
                fval += 0.01f;
                if (fval < 0.4) fval = 0.4f;
                else if (fval > 40) fval = 40f;
                q2(fval);
                RaiseEvent();
            }
            else
                q2(eq.quality2);
        }

        private void eqq2_ValueChanged(object sender, RoutedEventArgs e)
        {
            float fval;
            string str = eqq2.Text.Replace(',', '.');
            if (float.TryParse(str, NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out fval))
            {
                if (fval < 0.4) fval = 0.4f;
                else if (fval > 40) fval = 40f;
                q2(fval);
                RaiseEvent();
            }
            else
                q2(eq.quality2);
        }
        private void eqq2_ValueCancelled(object sender, RoutedEventArgs e)
        {
            q2(eq.quality2);
        }

        /// <summary>
        /// Converts the combo index back to the enum by adding one, so a cleared selection (index
        /// -1) gives the enum value 0. This handler does not check enable_events itself; RaiseEvent
        /// does.
        /// </summary>
        private void eqslope_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            slope((SLOPE_TYPES)(eqslope.SelectedIndex + 1));
            RaiseEvent();
        }

        /// <summary>
        /// This handler checks enable_events, so selections made by selectEntry during a
        /// programmatic update do not re-run type().
        /// </summary>
        private void eqfilter_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)
            {
                FILTERTYPES ft = FILTERTYPES.PEQ;
                bool result = convertEntryToFiter(ref ft);
                if (result)
                {
                    type(ft);
                    RaiseEvent();
                }
            }
        }

        /// <summary>
        /// Together with eqbypass_Unchecked, this keeps eq.bypass in step with the checkbox and
        /// reports the change.
        /// </summary>
        private void eqbypass_Checked(object sender, RoutedEventArgs e)
        {
            bypass(true);
            RaiseEvent();
        }

        private void eqbypass_Unchecked(object sender, RoutedEventArgs e)
        {
            bypass(false);
            RaiseEvent();
        }

        /// <summary>
        /// This parameterless overload sends the current eq as the payload. The
        /// UIElement.RaiseEvent overload below it performs the routing.
        /// </summary>
        private void RaiseEvent()
        {
            if (enable_events)
            {
                AsymmetricEQParameterEventArgs newEventArgs = new AsymmetricEQParameterEventArgs(AsymmetricEQControl.ParameterEvent);
                newEventArgs.eq = eq;
                RaiseEvent(newEventArgs);
            }
        }

        /// <summary>
        /// Copy is always offered.
        /// </summary>
        public void CopyEQFilterCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        /// <summary>
        /// Only writes a console line; copying is done by copyeq_Click.
        /// </summary>
        public void CopyEQFilterCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            System.Console.WriteLine("CopyEQFilterCommandExecuted");
        }


        /// <summary>
        /// Paste is offered only when the clipboard holds data under this control's Format. For
        /// example, a "MASTEREQ" copy is not offered to a control whose Format is "CHANNELEQ".
        /// </summary>
        public void PasteEQFilterCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = Clipboard.ContainsData(Format);
        }

        public void PasteEQFilterCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// Reads Marshal.SizeOf bytes from the clipboard stream and copies them into an unmanaged
        /// buffer. It rebuilds the parameter from the buffer and frees it. SetParameter applies the
        /// parameter with events suppressed, and the one RaiseEvent afterwards reports it. This
        /// relies on the layout matching the one copyeq_Click wrote.
        /// </summary>
        private void pasteeq_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            MemoryStream ms = (MemoryStream)Clipboard.GetData(Format);
            ASYMMETRICEQPARAMETER eqp = new ASYMMETRICEQPARAMETER();
            int size = Marshal.SizeOf(eqp);
            byte[] byteData = new byte[size];
            ms.Read(byteData, 0, size);
            IntPtr buf = Marshal.AllocHGlobal(size);
            Marshal.Copy(byteData, 0, buf, size);
            eqp = (ASYMMETRICEQPARAMETER)Marshal.PtrToStructure(buf, typeof(ASYMMETRICEQPARAMETER));
            Marshal.FreeHGlobal(buf);
            SetParameter(ref eqp);
            RaiseEvent();
        }

        /// <summary>
        /// Copies each field of eq into a new parameter and marshals it to its unmanaged byte
        /// layout. It then stores those bytes in a MemoryStream under the Format data name, which
        /// is the name pasteeq_Click reads back.
        /// </summary>
        private void copyeq_Click(object sender, System.Windows.RoutedEventArgs e)
        {

            ASYMMETRICEQPARAMETER eqp = new ASYMMETRICEQPARAMETER();
            eqp.bypass = eq.bypass;
            eqp.freq1 = eq.freq1;
            eqp.freq2 = eq.freq2;
            eqp.gain = eq.gain;
            eqp.quality1 = eq.quality1;
            eqp.quality2 = eq.quality2;
            eqp.type = eq.type;
            eqp.slope = eq.slope;
            int size = Marshal.SizeOf(eqp);
            byte[] byteData = new byte[size];
            MemoryStream ms = new MemoryStream(size);
            IntPtr buf = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(eqp, buf, true);
            Marshal.Copy(buf, byteData, 0, size);
            Marshal.FreeHGlobal(buf);
            ms.Write(byteData, 0, size);
            // The buffer is freed before the clipboard call; the stream holds its own copy of the
            // bytes.
            Clipboard.SetData(Format, ms);
        }

        /// <summary>
        /// Relabels the first two context-menu items to match Format. Any other Format value leaves
        /// the existing headers unchanged.
        /// </summary>
        private void Label_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            Label l = sender as Label;
            MenuItem mi = (MenuItem)l.ContextMenu.Items.GetItemAt(0);
            if (Format == "MASTEREQ")
            {
                mi.Header = "Copy User EQ Filter";
                mi = (MenuItem)l.ContextMenu.Items.GetItemAt(1);
                mi.Header = "Paste User EQ Filter";
            }
            else if(Format == "LINEARRAYEQ")
            {
                mi.Header = "Copy LineArray EQ Filter";
                mi = (MenuItem)l.ContextMenu.Items.GetItemAt(1);
                mi.Header = "Paste LineArray EQ Filter";
                return;
            }
            else if (Format == "CHANNELEQ")
            {
                mi.Header = "Copy Speaker EQ Filter";
                mi = (MenuItem)l.ContextMenu.Items.GetItemAt(1);
                mi.Header = "Paste Speaker EQ Filter";
            }
        }
    }
}
