/*
 * Edits one equalizer filter (type, slope, Q, gain, frequency, bypass) in a WPF user control by
 * keeping a private DSP.EQPARAMETER and the on-screen controls in step. The host pushes values in
 * through SetParameter and the Set* methods, which suspend event raising. User edits in the text
 * fields, combo boxes and bypass checkbox are parsed, clamped, stored, and then reported through
 * the bubbling Parameter routed event. Each value goes through one small private setter that
 * writes the struct field and redraws its control. Changing the type also rearranges which fields
 * are visible. Copy and paste carry the struct through the clipboard as marshalled bytes, under
 * the format name held in Format.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media.Animation;
using System.Runtime.InteropServices;

namespace DSPControllerUI
{
    public partial class EQControl : UserControl
    {
        /// <summary>
        /// The control's working filter. Every private setter writes into it, and RaiseEvent hands
        /// it to listeners. In SetParameter a parameter of the same name hides it, so the calls
        /// there read the caller's struct while the setters still fill this field.
        /// </summary>
        private DSP.EQPARAMETER eq;
        /// <summary>
        /// Gates RaiseEvent. It stays false until Loaded runs and during every Set* call. Setting
        /// SelectedIndex or IsChecked from code fires the selection and check handlers
        /// synchronously, and this flag keeps those programmatic changes from coming back out as
        /// Parameter events.
        /// </summary>
        private bool enable_events;

        /// <summary>
        /// Bubbling event raised on every user edit. Handlers receive an EQParameterEventArgs whose
        /// eq field holds the filter.
        /// </summary>
        public static RoutedEvent ParameterEvent =
               EventManager.RegisterRoutedEvent("Parameter", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(EQControl));
        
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
        public static readonly DependencyProperty CaptionProperty =
            DependencyProperty.Register("Caption", typeof(string), typeof(EQControl), new FrameworkPropertyMetadata(new PropertyChangedCallback(ChangeCaption)));

        /// <summary>
        /// WPF calls this only when the value actually changes, so UpdateCaption writing the same
        /// value back to Caption does not call it again.
        /// </summary>
        public static void ChangeCaption(DependencyObject source, DependencyPropertyChangedEventArgs e)
        {
            (source as EQControl).UpdateCaption(e.NewValue.ToString());
        }

        private void UpdateCaption(String caption)
        {
            Caption = caption;
            eqlabel.Content = Caption;
        }

        public string Format
        {
            get { return (string)GetValue(FormatProperty); }
            set { SetValue(FormatProperty, value); }
        }
        /// <summary>
        /// Used as the clipboard format name for copy and paste, and to choose the context menu
        /// wording. The wording covers "MASTEREQ", "LINEARRAYEQ" and "CHANNELEQ".
        /// </summary>
        public static readonly DependencyProperty FormatProperty =
            DependencyProperty.Register("Format", typeof(string), typeof(EQControl), new FrameworkPropertyMetadata("MASTEREQ"));

        /// <summary>
        /// bypass() keeps this as the inverse of eq.bypass.
        /// </summary>
        public bool IsNotBypassed
        {
            get { return (bool)GetValue(IsNotBypassedProperty); }
            set { SetValue(IsNotBypassedProperty, value); }
        }
        public static readonly DependencyProperty IsNotBypassedProperty =
            DependencyProperty.Register("IsNotBypassed", typeof(bool), typeof(EQControl), new FrameworkPropertyMetadata(false));


        /// <summary>
        /// Read only in UserControl_Loaded. When true, it appends an "Allpass" entry to the filter
        /// combo box.
        /// </summary>
        public bool Allpass
        {
            get { return (bool)GetValue(AllpassProperty); }
            set { SetValue(AllpassProperty, value); }
        }
        public static readonly DependencyProperty AllpassProperty =
            DependencyProperty.Register("Allpass", typeof(bool), typeof(EQControl), new FrameworkPropertyMetadata(false));

        /// <summary>
        /// Their CanExecute and Executed handlers are the public methods near the end of the class.
        /// </summary>
        public static RoutedCommand CopyEQFilterCommand = new RoutedCommand("CopyEQFilterCommand", typeof(EQControl));
        public static RoutedCommand PasteEQFilterCommand = new RoutedCommand("PasteEQFilterCommand", typeof(EQControl));
        
        public EQControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The order matters. type() runs first because slope() and q() read eq.type to decide Q
        /// visibility and the Q cap. slope() runs before q() because q() caps quality at 2.0 only
        /// for a twelve-dB slope.
        /// </summary>
        public void SetParameter(ref DSP.EQPARAMETER eq)
        {
            enable_events = false;
            type(eq.type);
            slope(eq.slope);
            q(eq.quality);
            gain(eq.gain);
            freq(eq.freq);
            bypass(eq.bypass);
            enable_events = true;
        }

        /// <summary>
        /// SetSlope, SetFreq, SetQ, SetGain and SetType each wrap a single setter with events
        /// switched off, so host updates are not echoed back as Parameter events.
        /// </summary>
        public void SetSlope(DSP.SLOPE_TYPES ival)
        {
            enable_events = false;
            slope(ival);
            enable_events = true;
        }

        public void SetFreq(float fval)
        {
            enable_events = false;
            freq(fval);
            enable_events = true;
        }

        public void SetQ(float fval)
        {
            enable_events = false;
            q(fval);
            enable_events = true;
        }

        public void SetGain(float fval)
        {
            enable_events = false;
            gain(fval);
            enable_events = true;
        }

        public void SetType(DSP.FILTERTYPES ival)
        {
            enable_events = false;
            type(ival);
            enable_events = true;
        }

        /// <summary>
        /// The combo box index is the enum value minus one, and eqslope_SelectionChanged adds the
        /// one back. A slope of 0 therefore gives index -1, which means nothing is selected.
        /// </summary>
        void slope(DSP.SLOPE_TYPES ival)
        {
            eq.slope = ival;
            eqslope.SelectedIndex = (int)ival - 1;
            // For the pass and allpass types, only the twelve-dB (second-order) choice shows the Q
            // field. Shelf and PEQ visibility is left to type().
            if(eq.type == DSP.FILTERTYPES.ALLPASS || eq.type == DSP.FILTERTYPES.LOPASS || eq.type == DSP.FILTERTYPES.HIPASS)
            {
                if (eq.slope == DSP.SLOPE_TYPES.SIX_DB_SLOPE)
                    qlabel.Visibility = eqq.Visibility = Visibility.Hidden;
                else if (eq.slope == DSP.SLOPE_TYPES.TWELVE_DB_SLOPE)
                    qlabel.Visibility = eqq.Visibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// Assigning SelectedIndex raises eqfilter_SelectionChanged, which calls type() again.
        /// Because eq.type is already updated at that point, the nested call sees no change and
        /// returns early, and the outer call then rebuilds the layout.
        /// </summary>
        void type(DSP.FILTERTYPES ival)
        {
            DSP.FILTERTYPES old_type = eq.type;
            eq.type = ival;
            eqfilter.SelectedIndex = (int)ival;

            // A type equal to the stored one leaves the layout untouched. On the first call this
            // includes the struct's default type.
            if (eq.type == old_type)
                return;

            // The labels, items and grid rows are rebuilt per type. Types without a case keep
            // whatever layout was there before.
            switch (eq.type)
            {
                case DSP.FILTERTYPES.ALLPASS:
                    {
                        slopelabel.Content = "ORDER";
                        eqslope.Items[0] = "first";
                        eqslope.Items[1] = "second";
                        gainlabel.Visibility = eqgain.Visibility = Visibility.Hidden;
                        slopelabel.Visibility = eqslope.Visibility = Visibility.Visible;
                        // For pass types the slope selector moves to rows 3–4. For shelves it
                        // moves to rows 7–8.
                        Grid.SetRow(eqslope, 4);
                        Grid.SetRow(slopelabel, 3);

                        qlabel.Visibility = eqq.Visibility = Visibility.Hidden;
                        // A missing slope (0) defaults to the first choice. Calling slope() here
                        // also sets SelectedIndex, which fires eqslope_SelectionChanged; that
                        // handler's event is still gated by enable_events.
                        if (eq.slope == 0)
                            slope(DSP.SLOPE_TYPES.SIX_DB_SLOPE);
                        // This lowers only the stored quality to at most 2.0. The text in eqq is
                        // not rewritten here.
                        if (eq.quality > 2.0)
                            eq.quality = 2.0F;
                    }
                    break;
                case DSP.FILTERTYPES.HIPASS:
                case DSP.FILTERTYPES.LOPASS:
                    {
                        slopelabel.Content = "SLOPE";
                        eqslope.Items[0] = "6dB/Oct";
                        eqslope.Items[1] = "12dB/Oct";
                        // The item labels are replaced before the default slope is applied, so the
                        // selected entry shows the new wording.
                        if (eq.slope == 0)
                            slope(DSP.SLOPE_TYPES.SIX_DB_SLOPE);
                        gainlabel.Visibility = eqgain.Visibility = Visibility.Hidden;
                        Grid.SetRow(eqslope, 4);
                        Grid.SetRow(slopelabel, 3);

                        // The pass types expose Q only at twelve dB per octave. This matches the
                        // cap in q().
                        if (eq.slope == DSP.SLOPE_TYPES.TWELVE_DB_SLOPE)
                            qlabel.Visibility = eqq.Visibility = Visibility.Visible;
                        else qlabel.Visibility = eqq.Visibility = Visibility.Hidden;
                        slopelabel.Visibility = eqslope.Visibility = Visibility.Visible;
                    }
                    break;
                case DSP.FILTERTYPES.HISHELV:
                case DSP.FILTERTYPES.LOSHELV:
                    {
                        slopelabel.Content = "SLOPE";
                        eqslope.Items[0] = "6dB/Oct";
                        eqslope.Items[1] = "12dB/Oct";
                        if (eq.slope == 0)
                            slope(DSP.SLOPE_TYPES.SIX_DB_SLOPE);
                        gainlabel.Visibility = eqgain.Visibility = Visibility.Visible;
                        Grid.SetRow(eqslope, 8);
                        Grid.SetRow(slopelabel, 7);

                        qlabel.Visibility = eqq.Visibility = Visibility.Hidden;
                        slopelabel.Visibility = eqslope.Visibility = Visibility.Visible;
                    }
                    break;
                // A peaking filter has no slope selector. Both gain and Q are shown.
                case DSP.FILTERTYPES.PEQ:
                    {
                        slopelabel.Content = "SLOPE";
                        eqslope.Items[0] = "6dB/Oct";
                        eqslope.Items[1] = "12dB/Oct";
                        gainlabel.Visibility = eqgain.Visibility = Visibility.Visible;
                        qlabel.Visibility = eqq.Visibility = Visibility.Visible;
                        slopelabel.Visibility = eqslope.Visibility = Visibility.Hidden;
                    }
                    break;
            }
        }

        /// <summary>
        /// Stores the float unrounded but displays it rounded half up to a whole number. For
        /// example, 999.6 is stored as is and shown as "1000 Hz".
        /// </summary>
        void freq(float fval)
        {
            int ival = (int)(fval + 0.5F);
            eq.freq = fval;
            int kHz = 0;
            string freq_str = ival.ToString(System.Globalization.CultureInfo.InvariantCulture);
            if (kHz == 1)
                freq_str += " kHz";
            else
                freq_str += " Hz";
            eqfreq.Text = freq_str;
        }

        void gain(float fval)
        {
            // Rounded to one decimal before storing, so the stored and displayed values agree. For
            // example, 3.14 becomes 3.1 and is shown as "3.1 dB".
            eq.gain = (float)Math.Round(fval, 1);
            string gain_str = eq.gain.ToString(System.Globalization.CultureInfo.InvariantCulture) + " dB";
            eqgain.Text = gain_str;
        }

        /// <summary>
        /// Rounds to two decimals, then caps at 2.0 for high-pass and low-pass at twelve dB. For
        /// example, 5.678 on such a filter becomes 5.68 and then 2. The cap depends on eq.type and
        /// eq.slope, so those must be set first.
        /// </summary>
        void q(float fval)
        {
            eq.quality = (float)Math.Round(fval, 2);
            if(eq.type == DSP.FILTERTYPES.HIPASS || eq.type == DSP.FILTERTYPES.LOPASS)
            {
                if (eq.slope == DSP.SLOPE_TYPES.TWELVE_DB_SLOPE)
                    if (eq.quality > 2.0)
                        eq.quality = 2.0F;
            }
            String str = eq.quality.ToString(System.Globalization.CultureInfo.InvariantCulture);
            eqq.Text = str;
        }

        /// <summary>
        /// Setting IsChecked raises eqbypass_Checked or eqbypass_Unchecked. Those handlers call
        /// bypass again and RaiseEvent, which is gated by enable_events.
        /// </summary>
        void bypass(bool ival)
        {
            eq.bypass = ival;
            eqbypass.IsChecked = eq.bypass;
            IsNotBypassed = !eq.bypass;
        }

        #region Filter editor click and key events
        /// <summary>
        /// Scans the text left to right. Digits and points are kept, a comma is turned into a
        /// point, and spaces are skipped. A 'k' or 'K' stops the scan and multiplies the result by
        /// 1000, and any other character just stops the scan. For example, "1,5 kHz" becomes 1500
        /// and "440 Hz" becomes 440. A leading minus or text with no digits leaves an unparsable
        /// string, and the method returns false.
        /// </summary>
        private bool GetFreqFromString(ref string s, out Int32 ival)
        {
            ival = 0;
            int kHz = 0;
            int decimalfound = 0;
            string strSAFE = "";
            foreach (char c in s)
            {
                if ((c >= '0' && c <= '9') || c == '.' || c == ',')
                    if (c == ',')
                        strSAFE += '.';
                    else
                        strSAFE += c;
                else if ((c == '.' || c == ',') && decimalfound == 0)
                {
                    strSAFE += ".";
                    decimalfound = 1;
                }
                else if (c == 'k' || c == 'K')
                {
                    kHz = 1;
                    break;
                }
                else if (c != ' ')
                    break;
            }
            float v = 0.0F;
            if (float.TryParse(strSAFE, System.Globalization.NumberStyles.AllowLeadingWhite |
                                        System.Globalization.NumberStyles.AllowTrailingWhite |
                                        System.Globalization.NumberStyles.AllowLeadingSign |
                                        System.Globalization.NumberStyles.AllowDecimalPoint |
                                        System.Globalization.NumberStyles.AllowThousands |
                                        System.Globalization.NumberStyles.AllowExponent
                                       , System.Globalization.CultureInfo.InvariantCulture, out v))
            {
                if (kHz == 1)
                    v *= 1000;
                // Rounds half up to a whole number of hertz. For example, 1234.5 becomes 1235.
                ival = (Int32)(v + 0.5F);
                return true;
            }
            else
                return false;
        }
        
        /// <summary>
        /// Works like the frequency scan but also keeps '-' and has no kHz handling. For example,
        /// "-3,5 dB" gives -3.5, and "abc" gives an empty string and false.
        /// </summary>
        private bool GetGainFromString(ref string s, out float fval)
        {
            fval = 0.0F;
            string strSAFE = "";
            foreach (char c in s)
            {
                if ((c >= '0' && c <= '9') || c == '.' || c == ',' || c == '-')
                    if (c == ',')
                        strSAFE += '.';
                    else
                        strSAFE += c;
                else if (c != ' ')
                    break;
            }
            return float.TryParse(strSAFE, System.Globalization.NumberStyles.AllowLeadingWhite |
                                            System.Globalization.NumberStyles.AllowTrailingWhite |
                                            System.Globalization.NumberStyles.AllowLeadingSign |
                                            System.Globalization.NumberStyles.AllowDecimalPoint |
                                            System.Globalization.NumberStyles.AllowThousands |
                                            System.Globalization.NumberStyles.AllowExponent
                                         , System.Globalization.CultureInfo.InvariantCulture, out fval); 
        }

        /// <summary>
        /// The "Allpass" entry is added only if missing, because Loaded can fire more than once.
        /// The eqfilter_SelectionChanged handler casts the item index straight to DSP.FILTERTYPES,
        /// so the appended entry means whichever type equals its index. Events are enabled only
        /// from this point on.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            if(Allpass && !eqfilter.Items.Contains("Allpass"))
                eqfilter.Items.Add("Allpass");
            enable_events = true;
        }

        /// <summary>
        /// Re-parses the displayed text, steps it down 1 Hz and clamps it to 20–20000 Hz. For
        /// example, "20 Hz" becomes 19 and is clamped back to 20. If the text does not parse, the
        /// last stored frequency is redrawn and no event is raised.
        /// </summary>
        private void eqfreq_ValueDown(object sender, RoutedEventArgs e)
        {
            int ival;
            String sFreq = eqfreq.Text;
            if (GetFreqFromString(ref sFreq, out ival))
            {
                ival--;
                if (ival < 20)
                    ival = 20;
                else if (ival > 20000)
                    ival = 20000;
                freq(ival);
                RaiseEvent();
            }
            else
                freq(eq.freq);
        }

        /// <summary>
        /// Same as ValueDown but steps up by 1 Hz. For example, "20000 Hz" becomes 20001, which
        /// clamps to 20000.
        /// </summary>
        private void eqfreq_ValueUp(object sender, RoutedEventArgs e)
        {
            int ival;
            String sFreq = eqfreq.Text;
            if (GetFreqFromString(ref sFreq, out ival))
            {
                ival++;
                if (ival < 20)
                    ival = 20;
                else if (ival > 20000)
                    ival = 20000;
                freq(ival);
                RaiseEvent();
            }
            else
                freq(eq.freq);
        }

        /// <summary>
        /// Applies typed text without a step, using the same 20–20000 Hz clamp. For example, "50k"
        /// gives 50000, which is stored as 20000.
        /// </summary>
        private void eqfreq_ValueChanged(object sender, RoutedEventArgs e)
        {
            int ival;
            String sFreq = eqfreq.Text;
            if (GetFreqFromString(ref sFreq, out ival))
            {
                if (ival < 20)
                    ival = 20;
                else if (ival > 20000)
                    ival = 20000;
                freq(ival);
                RaiseEvent();
            }
            else
                freq(eq.freq);
        }

        /// <summary>
        /// Discards the edit by redrawing the stored frequency.
        /// </summary>
        private void eqfreq_ValueCancelled(object sender, RoutedEventArgs e)
        {
            freq(eq.freq);
        }

        /// <summary>
        /// Steps the gain down by 0.1 dB within -80 to 12 dB. gain() then rounds to one decimal,
        /// which absorbs float drift from the 0.1 step.
        /// </summary>
        private void eqgain_ValueDown(object sender, RoutedEventArgs e)
        {
            float val;
            String sGain = eqgain.Text;
            if (GetGainFromString(ref sGain, out val))
            {
                val -= 0.1F;
                if (val < -80.0F)
                    val = -80.0F;
                else if (val > 12.0F)
                    val = 12.0F;
                gain(val);
                RaiseEvent();
            }
            else
                gain(eq.gain);
        }

        /// <summary>
        /// Steps up by 0.1 dB. For example, "12 dB" becomes 12.1, which is clamped to 12.
        /// </summary>
        private void eqgain_ValueUp(object sender, RoutedEventArgs e)
        {
            float val;
            String sGain = eqgain.Text;
            if (GetGainFromString(ref sGain, out val))
            {
                val += 0.1F;
                if (val < -80.0F)
                    val = -80.0F;
                else if (val > 12.0)
                    val = 12.0F;
                gain(val);
                RaiseEvent();
            }
            else
                gain(eq.gain);
        }

        /// <summary>
        /// Applies typed gain clamped to -80 to 12 dB. For example, "-95" is stored as -80.
        /// </summary>
        private void eqgain_ValueChanged(object sender, RoutedEventArgs e)
        {
            float val;
            String sGain = eqgain.Text;
            if (GetGainFromString(ref sGain, out val))
            {
                if (val < -80.0F)
                    val = -80.0F;
                else if (val > 12.0F)
                    val = 12.0F;
                gain(val);
                RaiseEvent();
            }
            else
                gain(eq.gain);
        }

        /// <summary>
        /// Discards the edit by redrawing the stored gain.
        /// </summary>
        private void eqgain_ValueCancelled(object sender, RoutedEventArgs e)
        {
            gain(eq.gain);
        }

        /// <summary>
        /// Q text is parsed as is under the invariant culture, with none of the comma-to-point
        /// conversion or unit stripping used for frequency and gain. The value is stepped by 0.1
        /// and clamped to 0.4–40, and q() may then cap it further at 2.0.
        /// </summary>
        private void eqq_ValueDown(object sender, RoutedEventArgs e)
        {
            float val;
            String sQ = eqq.Text;
            if (float.TryParse(sQ, System.Globalization.NumberStyles.AllowLeadingWhite |
                                   System.Globalization.NumberStyles.AllowTrailingWhite |
                                   System.Globalization.NumberStyles.AllowLeadingSign |
                                   System.Globalization.NumberStyles.AllowDecimalPoint |
                                   System.Globalization.NumberStyles.AllowThousands |
                                   System.Globalization.NumberStyles.AllowExponent
                                  , System.Globalization.CultureInfo.InvariantCulture, out val))
            {
                val -= 0.1F;
                if (val < 0.4)
                    val = 0.4F;
                else if (val > 40.0F)
                    val = 40.0F;
                q(val);
                RaiseEvent();

            }
            else
                q(eq.quality);
        }

        /// <summary>
        /// Steps up by 0.1. For example, 39.95 becomes 40.05, which is clamped to 40 before q()
        /// rounds it.
        /// </summary>
        private void eqq_ValueUp(object sender, RoutedEventArgs e)
        {
            float val;
            String sQ = eqq.Text;
            if (float.TryParse(sQ, System.Globalization.NumberStyles.AllowLeadingWhite |
                                   System.Globalization.NumberStyles.AllowTrailingWhite |
                                   System.Globalization.NumberStyles.AllowLeadingSign |
                                   System.Globalization.NumberStyles.AllowDecimalPoint |
                                   System.Globalization.NumberStyles.AllowThousands |
                                   System.Globalization.NumberStyles.AllowExponent
                                  , System.Globalization.CultureInfo.InvariantCulture, out val))
            {
                val += 0.1F;
                if (val < 0.4)
                    val = 0.4F;
                else if (val > 40.0F)
                    val = 40.0F;
                q(val);
                RaiseEvent();

            }
            else
                q(eq.quality);
        }

        /// <summary>
        /// Applies typed Q clamped to 0.4–40. If the text does not parse, the stored Q is redrawn.
        /// </summary>
        private void eqq_ValueChanged(object sender, RoutedEventArgs e)
        {
            float val;
            String sQ = eqq.Text;
            if (float.TryParse(sQ, System.Globalization.NumberStyles.AllowLeadingWhite |
                                   System.Globalization.NumberStyles.AllowTrailingWhite |
                                   System.Globalization.NumberStyles.AllowLeadingSign |
                                   System.Globalization.NumberStyles.AllowDecimalPoint |
                                   System.Globalization.NumberStyles.AllowThousands |
                                   System.Globalization.NumberStyles.AllowExponent
                                  , System.Globalization.CultureInfo.InvariantCulture, out val))
            {
                if (val < 0.4)
                    val = 0.4F;
                else if (val > 40.0F)
                    val = 40.0F;
                q(val);
                RaiseEvent();
            }
            else
                q(eq.quality);
        }

        /// <summary>
        /// Discards the edit by redrawing the stored Q.
        /// </summary>
        private void eqq_ValueCancelled(object sender, RoutedEventArgs e)
        {
            q(eq.quality);
        }

        private void eqslope_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Adds one to the index to get the slope value, so a cleared selection (-1) maps to 0.
            slope((DSP.SLOPE_TYPES)(this.eqslope.SelectedIndex + 1));
            RaiseEvent();
        }

        private void eqfilter_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The item index is taken directly as the filter type, so the combo box items must
            // stay in DSP.FILTERTYPES order.
            type((DSP.FILTERTYPES)this.eqfilter.SelectedIndex);
            RaiseEvent();
        }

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
        /// Sends eq to listeners only while enable_events is true. This overload takes no arguments
        /// and builds the args that it passes to UIElement.RaiseEvent.
        /// </summary>
        void RaiseEvent()
        {
            if (enable_events)
            {
                EQParameterEventArgs newEventArgs = new EQParameterEventArgs(ParameterEvent);
                newEventArgs.eq = eq;
                RaiseEvent(newEventArgs);
            }
        }

        #endregion

        public void CopyEQFilterCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyEQFilterCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            Console.WriteLine("CopyEQFilterCommandExecuted");
        }

        public void PasteEQFilterCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Paste is enabled only when the clipboard holds data under this control's Format
            // name, so a filter copied under another Format is not offered here.
            e.CanExecute = Clipboard.ContainsData(Format);
        }
        
        public void PasteEQFilterCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        private void pasteeq_Click(object sender, RoutedEventArgs e)
        {
            // Reads exactly Marshal.SizeOf bytes from the clipboard stream, moves them through
            // unmanaged memory and rebuilds the struct. This only works if the bytes were produced
            // by copyeq_Click from the same EQPARAMETER layout.
            MemoryStream ms = (MemoryStream)Clipboard.GetData(Format);

            DSP.EQPARAMETER reqeq = new DSP.EQPARAMETER();
            int size = Marshal.SizeOf(reqeq);
            byte[] arr = new byte[size];

            ms.Read(arr, 0, size);
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.Copy(arr, 0, ptr, size);
            reqeq = (DSP.EQPARAMETER)Marshal.PtrToStructure(ptr, typeof(DSP.EQPARAMETER));
            Marshal.FreeHGlobal(ptr);
            // SetParameter applies every field with events off, and the single RaiseEvent
            // afterwards reports the whole pasted filter once.
            SetParameter(ref reqeq);
            RaiseEvent();
        }

        private void copyeq_Click(object sender, RoutedEventArgs e)
        {
            // The six fields are copied one by one into a fresh struct, which is then marshalled
            // to bytes and placed on the clipboard under the Format name.
            DSP.EQPARAMETER req_eq = new DSP.EQPARAMETER();
            req_eq.bypass = eq.bypass;
            req_eq.freq = eq.freq;
            req_eq.gain = eq.gain;
            req_eq.quality = eq.quality;
            req_eq.type = eq.type;
            req_eq.slope = eq.slope;

            // The byte size and layout come from the marshalled form of EQPARAMETER, and
            // pasteeq_Click reverses these same steps.
            int size = Marshal.SizeOf(req_eq);
            byte[] arr = new byte[size];
            MemoryStream ms = new MemoryStream(size);
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(req_eq, ptr, true);
            Marshal.Copy(ptr, arr, 0, size);
            ms.Write(arr, 0, size);
            Clipboard.SetData(Format, ms);
            Marshal.FreeHGlobal(ptr);
        }

        /// <summary>
        /// Relabels the first two context menu items (copy, then paste) to match Format. Any other
        /// Format leaves the headers as they are.
        /// </summary>
        private void Label_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            Label label = sender as Label;
            MenuItem item = (MenuItem)label.ContextMenu.Items.GetItemAt(0);
            if (Format == "MASTEREQ")
            {
                item.Header = "Copy Master EQ Filter";
                item = (MenuItem)label.ContextMenu.Items.GetItemAt(1);
                item.Header = "Paste Master EQ Filter";
            }

            else if (Format == "LINEARRAYEQ")
            {
                item.Header = "Copy LineArray EQ Filter";
                item = (MenuItem)label.ContextMenu.Items.GetItemAt(1);
                item.Header = "Paste LineArray EQ Filter";
            }
            else if (Format == "CHANNELEQ")
            {
                item.Header = "Copy Channel EQ Filter";
                item = (MenuItem)label.ContextMenu.Items.GetItemAt(1);
                item.Header = "Paste Channel EQ Filter";
            }
        }
    }
}
