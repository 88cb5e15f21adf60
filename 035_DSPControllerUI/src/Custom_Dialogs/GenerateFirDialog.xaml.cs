/*
 * Edits a FIR filter header (type, high-pass and low-pass corner frequencies, slope) in a dialog
 * window and reports each accepted change as the tunnelling Parameter routed event carrying a
 * FirGeneratorEventArgs. SetParameter loads a header into the private firheader copy and the text
 * fields. The spin and text-changed handlers parse the field text, step and clamp it, write it
 * back through hpfreq, lpfreq or slope (which update firheader and reformat the text), and then
 * raise the event. enable_events suppresses events while SetParameter pushes values in and before
 * the window has loaded. The Generate button hands firheader to the fircontrol field, and the
 * window position is kept in a static point across instances.
 */
using System;
using System.Windows;
using System.Windows.Controls;


namespace DSPControllerUI.Custom_Dialogs
{
    /// <summary>
    /// Event data for ParameterEvent; RaiseEvent() fills firheader with the dialog's header state
    /// at the moment the event is built.
    /// </summary>
    public class FirGeneratorEventArgs : RoutedEventArgs
    {
        public DSP.FIRHEADER firheader;
        public FirGeneratorEventArgs(RoutedEvent e)
            : base(e)
        { }
    }


    /// <summary>
    /// Interaction logic for GenerateFirDialog.xaml
    /// </summary>
    public partial class GenerateFirDialog : Window
    {
        // Register the routed event
        public static RoutedEvent ParameterEvent = EventManager.RegisterRoutedEvent(
            "Parameter", RoutingStrategy.Tunnel, typeof(RoutedEventHandler), typeof(GenerateFirDialog));


        /// <summary>
        /// Handlers attach to ParameterEvent, which is registered with tunnel routing, so it
        /// travels from the root of the element tree down towards this window.
        /// </summary>
        public event RoutedEventHandler Parameter
        {
            add { AddHandler(ParameterEvent, value); }
            remove { RemoveHandler(ParameterEvent, value); }
        }
        /// <summary>
        /// Each new dialog opens where the last one was when it unloaded, or at 50,50 for the
        /// first.
        /// </summary>
        public GenerateFirDialog()
        {
            InitializeComponent();
            Left = pt.X;
            Top = pt.Y;
        }
        /// <summary>
        /// Static, so it is shared by all instances; Window_Unloaded writes the closing position
        /// back into it.
        /// </summary>
        private static Point pt = new Point(50, 50);

        /// <summary>
        /// Working copy of the header that every handler edits and that RaiseEvent and
        /// generate_Click hand out.
        /// </summary>
        private DSP.FIRHEADER firheader;

        /// <summary>
        /// Must be assigned by the caller before Generate is clicked, because generate_Click calls
        /// into it without a null check.
        /// </summary>
        public FirControl fircontrol;
        /// <summary>
        /// Events are switched off while the fields are filled, so loading a header raises no
        /// Parameter event.
        /// </summary>
        public void SetParameter(ref DSP.FIRHEADER fh)
        {
            enable_events = false;

            firheader = fh;
            // Each setter writes its value back into firheader (slope rounded to one decimal) and
            // rewrites the matching text field.
            lpfreq(firheader.flp);
            hpfreq(firheader.fhp);
            slope(firheader.slope);
            // Unknown type values hide both frequency fields; otherwise only the corners that the
            // filter type uses are shown, and its radio button is checked.
            switch((DSP.FIRTYPES)firheader.type)
            {
                default:
                    hpf.Visibility = System.Windows.Visibility.Hidden;
                    hpflabel.Visibility = System.Windows.Visibility.Hidden;
                    lpf.Visibility = System.Windows.Visibility.Hidden;
                    lpflabel.Visibility = System.Windows.Visibility.Hidden;
                    break;
                case DSP.FIRTYPES.LOPASS:
                    hpf.Visibility = System.Windows.Visibility.Hidden;
                    hpflabel.Visibility = System.Windows.Visibility.Hidden;

                    lpf.Visibility = System.Windows.Visibility.Visible;
                    lpflabel.Visibility = System.Windows.Visibility.Visible;
                    lpradioButton.IsChecked = true;
                    break;
                case DSP.FIRTYPES.HIPASS:
                    hpf.Visibility = System.Windows.Visibility.Visible;
                    hpflabel.Visibility = System.Windows.Visibility.Visible;

                    lpf.Visibility = System.Windows.Visibility.Hidden;
                    lpflabel.Visibility = System.Windows.Visibility.Hidden;
                    hpradioButton.IsChecked = true;
                    break;
                case DSP.FIRTYPES.BANDPASS:
                    hpf.Visibility = System.Windows.Visibility.Visible;
                    hpflabel.Visibility = System.Windows.Visibility.Visible;

                    lpf.Visibility = System.Windows.Visibility.Visible;
                    lpflabel.Visibility = System.Windows.Visibility.Visible;
                    bpradioButton.IsChecked = true;
                    break;
            }
            enable_events = true;
        }
        /// <summary>
        /// Builds a number from digits, '.' and ',' (a comma becomes a decimal point), skipping
        /// spaces. A 'k' or 'K' ends the scan and multiplies by 1000, and any other character just
        /// ends it. Examples: "2,5 kHz" gives "2.5" times 1000, which is 2500; "200 Hz" stops at
        /// 'H' and gives 200. Text with no digits fails to parse and returns false with ival 0.
        /// </summary>
        private bool GetFreqFromString(ref string s, out int ival)
        {
            ival = 0;
            int f = 0;
            string numberstring = "";
            char c;
            foreach (char ch in s)
            {
                c = ch;
                // A minus sign is not collected, so it ends the scan like any other character.
                if ((c >= '0' && c <= '9') || c == '.' || c == ',')
                {
                    if (c == ',')
                        numberstring += '.';
                    else
                        numberstring += c;
                }
                else
                {
                    if (c == 'k' || c == 'K')
                    {
                        f = 1;
                        break;
                    }
                    else if (c != ' ')
                        break;
                }
            }
            float v = 0;
            if (float.TryParse(numberstring,
                               System.Globalization.NumberStyles.AllowLeadingWhite |
                               System.Globalization.NumberStyles.AllowTrailingWhite |
                               System.Globalization.NumberStyles.AllowLeadingSign |
                               System.Globalization.NumberStyles.AllowDecimalPoint |
                               System.Globalization.NumberStyles.AllowThousands |
                               System.Globalization.NumberStyles.AllowExponent,
                               System.Globalization.CultureInfo.InvariantCulture, out v))
            {
                if (f == 1)
                    v *= 1000;
                // Rounds to the nearest integer for non-negative values, e.g. 999.6 becomes 1000.
                ival = (int)(v + 0.5f);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Collects digits, '.', ',' (as '.') and '-' up to the first other character, including a
        /// space, so "12,5 dB" parses as 12.5.
        /// </summary>
        private bool GetGainFromString(ref string s, out float fval)
        {
            fval = 0;
            string numberstring = "";
            char c;
            foreach (char ch in s)
            {
                c = ch;
                if ((c >= '0' && c <= '9') || c == '.' || c == ',' || c == '-')
                    numberstring += (c == ',') ? '.' : c;
                else
                    break;
            }
            if (float.TryParse(numberstring,
                               System.Globalization.NumberStyles.AllowLeadingWhite |
                               System.Globalization.NumberStyles.AllowTrailingWhite |
                               System.Globalization.NumberStyles.AllowLeadingSign |
                               System.Globalization.NumberStyles.AllowDecimalPoint |
                               System.Globalization.NumberStyles.AllowThousands |
                               System.Globalization.NumberStyles.AllowExponent,
                               System.Globalization.CultureInfo.InvariantCulture, out fval))
                return true;
            else return false;
        }

        /// <summary>
        /// Stores the unrounded value in fhp but displays the rounded integer. Whole thousands are
        /// shown in kHz: 2000 becomes "2 kHz", 2500 stays "2500 Hz", and 0 shows as "0 kHz".
        /// </summary>
        public void hpfreq(float fval)
        {
            int ifval = (int)(fval + 0.5f);
            firheader.fhp = fval;
            int f = 0;
            if (ifval % 1000 == 0)
            {
                ifval = ifval / 1000;
                f = 1;
            }
            string s = ifval.ToString(System.Globalization.CultureInfo.InvariantCulture);
            if (f == 1) s += " kHz"; else s += " Hz";
            hpf.Text = s;
        }
        /// <summary>
        /// Same formatting as hpfreq, for flp and the lpf field.
        /// </summary>
        public void lpfreq(float fval)
        {
            int ifval = (int)(fval + 0.5f);
            firheader.flp = fval;
            int f = 0;
            if (ifval % 1000 == 0)
            {
                ifval = ifval / 1000;
                f = 1;
            }
            string s = ifval.ToString(System.Globalization.CultureInfo.InvariantCulture);
            if (f == 1) s += " kHz"; else s += " Hz";
            lpf.Text = s;

        }

        /// <summary>
        /// Rounds to one decimal before storing, so the header and the text always agree, e.g.
        /// 24.37 becomes "24.4 dB".
        /// </summary>
        public void slope(float fval)
        {
            firheader.slope = (float)Math.Round(fval,1);
            string s = firheader.slope.ToString(System.Globalization.CultureInfo.InvariantCulture) + " dB";
            ripple.Text = s;
        }



        /// <summary>
        /// Spin-down for the high-pass corner. The new value is accepted only if it stays below the
        /// low-pass corner, unless the filter is high-pass only, where flp does not matter.
        /// </summary>
        private void hpf_ValueDown(object sender, RoutedEventArgs e)
        {
            int v;
            string s = hpf.Text;
            if (GetFreqFromString(ref s, out v))
            {
                // Steps 1000 Hz from whole kHz above 1 kHz, otherwise 1 Hz: 5000 goes to 4000,
                // 1000 goes to 999, and 4500 goes to 4499.
                if (v % 1000 == 0 && v > 1000) v -= 1000;
                else v--;
                // Keeps every corner within 20 Hz to 20 kHz.
                if (v < 20) v = 20;
                else if (v > 20000) v = 20000;
                if (v < firheader.flp || firheader.type == (int)DSP.FIRTYPES.HIPASS)
                {
                    hpfreq(v);
                    RaiseEvent();
                }
                else
                {
                    // Rejected steps put the text that was read back into the field and raise no
                    // event.
                    hpf.Text = s;
                }
            }
            else
            {
                hpf.Text = s;
            }

        }

        /// <summary>
        /// Mirror of hpf_ValueDown: a new low-pass corner must stay above fhp unless the filter is
        /// low-pass only.
        /// </summary>
        private void lpf_ValueDown(object sender, RoutedEventArgs e)
        {
            int v;
            string s = lpf.Text;
            if (GetFreqFromString(ref s, out v))
            {
                if (v % 1000 == 0 && v > 1000) v -= 1000;
                else v--;
                if (v < 20) v = 20;
                else if (v > 20000) v = 20000;
                if (v > firheader.fhp || firheader.type == (int)DSP.FIRTYPES.LOPASS)
                {
                    lpfreq(v);
                    RaiseEvent();
                }
                else
                {
                    lpf.Text = s;
                }
            }
            else
            {
                lpf.Text = s;
            }
        }

        /// <summary>
        /// Lowers the slope by 1 dB, clamped to 21..100 dB, e.g. 21.5 goes to 20.5 and is clamped
        /// to 21.
        /// </summary>
        private void ripple_ValueDown(object sender, RoutedEventArgs e)
        {
            float v;
            string s = ripple.Text;
            if (GetGainFromString(ref s, out v))
            {
                --v;
                if (v < 21) v = 21;
                else if (v > 100) v = 100;
                slope(v);
                RaiseEvent();
            }
            else
            {
                ripple.Text = s;
            }

        }

        /// <summary>
        /// Steps up with the same rule as the down handler, so 1000 goes to 1001 (not above 1000)
        /// and 2000 goes to 3000.
        /// </summary>
        private void hpf_ValueUp(object sender, RoutedEventArgs e)
        {
            int v;
            string s = hpf.Text;
            if (GetFreqFromString(ref s, out v))
            {
                if (v % 1000 == 0 && v > 1000) v += 1000;
                else v++;
                if (v < 20) v = 20;
                else if (v > 20000) v = 20000;
                if (v < firheader.flp || firheader.type == (int)DSP.FIRTYPES.HIPASS)
                {
                    hpfreq(v);
                    RaiseEvent();
                }
                else
                {
                    hpf.Text = s;
                }
            }
            else
            {
                hpf.Text = s;
            }
        }

        /// <summary>
        /// Mirror of hpf_ValueUp, with the constraint that the low-pass corner stays above fhp.
        /// </summary>
        private void lpf_ValueUp(object sender, RoutedEventArgs e)
        {
            int v;
            string s = lpf.Text;
            if (GetFreqFromString(ref s, out v))
            {
                if (v % 1000 == 0 && v > 1000) v += 1000;
                else v++;
                if (v < 20) v = 20;
                else if (v > 20000) v = 20000;
                if (v > firheader.fhp || firheader.type == (int)DSP.FIRTYPES.LOPASS)
                {
                    lpfreq(v);
                    RaiseEvent();
                }
                else
                {
                    lpf.Text = s;
                }
            }
            else
            {
                lpf.Text = s;
            }

        }

        /// <summary>
        /// Raises the slope by 1 dB within 21..100 dB.
        /// </summary>
        private void ripple_ValueUp(object sender, RoutedEventArgs e)
        {
            float v;
            string s = ripple.Text;
            if (GetGainFromString(ref s, out v))
            {
                ++v;
                if (v < 21) v = 21;
                else if (v > 100) v = 100;
                slope(v);
                RaiseEvent();
            }
            else
            {
                ripple.Text = s;
            }
        }

        /// <summary>
        /// Typed input for the high-pass corner: no stepping, only clamping. If the text cannot be
        /// parsed or would not stay below flp, it is replaced with the stored fhp, reformatted.
        /// </summary>
        private void hpf_ValueChanged(object sender, RoutedEventArgs e)
        {
            int v;
            string s = hpf.Text;
            if (GetFreqFromString(ref s, out v))
            {
                if (v < 20) v = 20;
                else if (v > 20000) v = 20000;
                if (v < firheader.flp || firheader.type == (int)DSP.FIRTYPES.HIPASS)
                {
                    hpfreq(v);
                    RaiseEvent();
                }
                else
                    hpfreq(firheader.fhp);
            }
            else
                hpfreq(firheader.fhp);
        }

        /// <summary>
        /// Typed input for the low-pass corner; invalid or not-above-fhp input reverts to the
        /// stored flp.
        /// </summary>
        private void lpf_ValueChanged(object sender, RoutedEventArgs e)
        {
            int v;
            string s = lpf.Text;
            if (GetFreqFromString(ref s, out v))
            {
                if (v < 20) v = 20;
                else if (v > 20000) v = 20000;
                if (v > firheader.fhp || firheader.type == (int)DSP.FIRTYPES.LOPASS)
                {
                    lpfreq(v);
                    RaiseEvent();
                }
                else
                    lpfreq(firheader.flp);
            }
            else
                lpfreq(firheader.flp);
        }

        /// <summary>
        /// Typed slope input clamped to 21..100 dB; unparsable text reverts to the stored slope.
        /// </summary>
        private void ripple_ValueChanged(object sender, RoutedEventArgs e)
        {
            float v;
            string s = ripple.Text;
            if (GetGainFromString(ref s, out v))
            {
                if (v < 21) v = 21;
                else if (v > 100) v = 100;
                slope(v);
                RaiseEvent();
            }
            else
                slope(firheader.slope);
        }
        /// <summary>
        /// Shows only the low-pass field and sets the type. No Parameter event is raised here; the
        /// next value change carries the new type.
        /// </summary>
        private void lpradioButton_Checked(object sender, RoutedEventArgs e)
        {
            if (hpflabel.IsVisible) hpflabel.Visibility = System.Windows.Visibility.Hidden;
            if (hpf.IsVisible) hpf.Visibility = System.Windows.Visibility.Hidden;
            if (!lpflabel.IsVisible) lpflabel.Visibility = System.Windows.Visibility.Visible;
            if (!lpf.IsVisible) lpf.Visibility = System.Windows.Visibility.Visible;
            firheader.type = (int)DSP.FIRTYPES.LOPASS;
        }

        private void hpradioButton_Checked(object sender, RoutedEventArgs e)
        {
            if (!hpflabel.IsVisible) hpflabel.Visibility = System.Windows.Visibility.Visible;
            if (!hpf.IsVisible) hpf.Visibility = System.Windows.Visibility.Visible;
            if (lpflabel.IsVisible) lpflabel.Visibility = System.Windows.Visibility.Hidden;
            if (lpf.IsVisible) lpf.Visibility = System.Windows.Visibility.Hidden;
            firheader.type = (int)DSP.FIRTYPES.HIPASS;

        }

        /// <summary>
        /// Band-pass needs both corners with the high-pass below the low-pass.
        /// </summary>
        private void bpradioButton_Checked(object sender, RoutedEventArgs e)
        {
            if (!hpflabel.IsVisible) hpflabel.Visibility = System.Windows.Visibility.Visible;
            if (!hpf.IsVisible) hpf.Visibility = System.Windows.Visibility.Visible;
            if (!lpflabel.IsVisible) lpflabel.Visibility = System.Windows.Visibility.Visible;
            if (!lpf.IsVisible) lpf.Visibility = System.Windows.Visibility.Visible;
            firheader.type = (int)DSP.FIRTYPES.BANDPASS;
            // For example, with flp 1000 and fhp 2000, fhp becomes 999 and the field is redrawn to
            // match.
            if (firheader.fhp > firheader.flp) firheader.fhp = firheader.flp - 1;
            hpfreq(firheader.fhp);
        }

        /// <summary>
        /// The event carries only firheader, so receivers learn of the bypass change by the event
        /// alone.
        /// </summary>
        private void bypass_Checked(object sender, RoutedEventArgs e)
        {
            RaiseEvent();
        }

        private void bypass_Unchecked(object sender, RoutedEventArgs e)
        {
            RaiseEvent();
        }


        /// <summary>
        /// False until Window_Loaded and during SetParameter; RaiseEvent does nothing while it is
        /// false.
        /// </summary>
        private bool enable_events = false;

        private void generate_Click(object sender, RoutedEventArgs e)
        {
            // Passes the working header by reference, so fircontrol can read it and change it.
            fircontrol.generate_Parameter(ref firheader);
        }
        /// <summary>
        /// Builds new event args holding the current firheader and raises ParameterEvent from this
        /// window.
        /// </summary>
        private void RaiseEvent()
        {
            if (enable_events)
            {
                FirGeneratorEventArgs newEventArgs = new FirGeneratorEventArgs(ParameterEvent);
                newEventArgs.firheader = firheader;
                RaiseEvent(newEventArgs);
            }
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            enable_events = true;
        }

        /// <summary>
        /// Saves the position for the constructor of the next dialog.
        /// </summary>
        private void Window_Unloaded(object sender, RoutedEventArgs e)
        {
            pt.X = Left; pt.Y = Top;
        }
    }
}
