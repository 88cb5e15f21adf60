/*
 * Dialog window that edits one measurement parameter set held in prm: start and stop frequency,
 * settle time, q, level, two channel bits and two flag bits. SetParameter copies prm's values into
 * the text boxes and check boxes. Each text box's ValueUp, ValueDown and ValueChanged handler
 * parses the current text, steps and clamps it, then calls a setter such as startfreq, which
 * writes the result into prm and re-renders the text. Because these setters write prm at once, prm
 * already holds the edited numbers before apply_Click runs. apply_Click then packs the check boxes
 * into channelmask and the flag word and closes with DialogResult true.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Globalization;
using DSPControllerUI;

namespace RCM28RemoteAmpsUINET.InPlaceControls
{
    /// <summary>
    /// Interaction logic for MeasurementParameter.xaml
    /// </summary>
    public partial class MeasurementParameter : Window
    {
        /// <summary>
        /// Filled by SetParameter and then updated in place by each value setter below as the user
        /// edits.
        /// </summary>
        private GPIPRM_MEAS prm;
        /// <summary>
        /// Scans left to right, keeping digits, '.' and ',' (a comma becomes '.'), skipping spaces
        /// and stopping at the first other character. A 'k' or 'K' also stops the scan and later
        /// multiplies by 1000. For example, "1,5 ms" gives "1.5" and so 1.5, and "2k" gives 2000. A
        /// leading '-' stops the scan with nothing kept, so the parse fails and the method returns
        /// false.
        /// </summary>
        bool GetFloatFromString(ref string s, out float val)
        {
            int kflag = 0;
            val = 0;
            string strval = "";
            foreach (char c in s)
            {
                if (((c >= '0') && (c <= '9')) || (c == '.') || (c == ','))
                {
                    if (c == ',')
                        strval += '.';
                    else
                        strval += c;
                }
                else
                {
                    if ((c == 'k') || (c == 'K'))
                    {
                        kflag = 1;
                        break;
                    }
                    if (c == ' ')
                        continue;
                    break;
                }
            }
            // Since commas were turned into points, "1,234" parses as 1.234, not 1234. Text such
            // as "1.2.3" fails and returns false.
            if (float.TryParse(strval, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out val))
            {
                if (kflag == 1)
                    val = val * 1000;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Rounds to one decimal before storing, so 12.34 becomes 12.3 and shows as "12.3 ms". This
        /// also removes float noise left by the 0.1f steps, such as 0.3000001.
        /// </summary>
        private void time(int c, float fval)
        {
            prm.meas.settletime = (float)Math.Round((double)fval, 1);
            string str = prm.meas.settletime.ToString(CultureInfo.InvariantCulture) + " ms";
            this.timectrl.Text = str;
        }

        /// <summary>
        /// Steps down by 0.1 ms and clamps to 0..30, so "0.05 ms" becomes -0.05 and then 0. If the
        /// text can't be parsed, it is rewritten from the stored settle time.
        /// </summary>
        private void time_ValueDown(object sender, RoutedEventArgs e)
        {
            int axis = 0;
            float val;
            string str = this.timectrl.Text;
            if (GetFloatFromString(ref str, out val))
            {
                val -= 0.1f;
                if (val < 0)
                    val = 0;
                else if (val > 30)
                    val = 30;
                time(axis, val);
                return;
            }
            time(axis, prm.meas.settletime);
        }

        private void time_ValueUp(object sender, RoutedEventArgs e)
        {
            int axis = 0;
            float val;
            string str = this.timectrl.Text;
            if (GetFloatFromString(ref str, out val))
            {
                val += 0.1f;
                if (val < 0)
                    val = 0;
                else if (val > 30)
                    val = 30;
                time(axis, val);
                return;
            }
            time(axis, prm.meas.settletime);
        }

        /// <summary>
        /// Clamps the typed value without stepping, so "45" becomes 30 and shows as "30 ms".
        /// </summary>
        private void time_ValueChanged(object sender, RoutedEventArgs e)
        {
            int axis = 0;
            float val;
            string str = this.timectrl.Text;
            if (GetFloatFromString(ref str, out val))
            {
                if (val < 0)
                    val = 0;
                else if (val > 30)
                    val = 30;
                time(axis, val);
                return;
            }
            time(axis, prm.meas.settletime);
        }

        /// <summary>
        /// Stores the value unrounded, but the text shows one decimal through "F01", so 2.46
        /// displays as "2.5". The next step parses the displayed text, so the rounded figure is
        /// what gets stepped.
        /// </summary>
        private void q(int c, float fval)
        {
            prm.meas.q = fval;
            string str = fval.ToString("F01", CultureInfo.InvariantCulture);
            this.qctrl.Text = str;
        }

        /// <summary>
        /// Steps q by 0.1 and clamps to 0..40. If the text can't be parsed, it is restored from the
        /// stored q.
        /// </summary>
        private void q_ValueDown(object sender, RoutedEventArgs e)
        {
            int axis = 0;
            float val;
            string str = this.qctrl.Text;
            if (GetFloatFromString(ref str, out val))
            {
                val -= 0.1f;
                if (val < 0)
                    val = 0;
                else if (val > 40)
                    val = 40;
                q(axis, val);
                return;
            }
            q(axis, prm.meas.q);
        }

        private void q_ValueUp(object sender, RoutedEventArgs e)
        {
            int axis = 0;
            float val;
            string str = this.qctrl.Text;
            if (GetFloatFromString(ref str, out val))
            {
                val += 0.1f;
                if (val < 0)
                    val = 0;
                else if (val > 40)
                    val = 40;
                q(axis, val);
                return;
            }
            q(axis, prm.meas.q);
        }

        private void q_ValueChanged(object sender, RoutedEventArgs e)
        {
            int axis = 0;
            float val;
            string str = this.qctrl.Text;
            if (GetFloatFromString(ref str, out val))
            {
                if (val < 0)
                    val = 0;
                else if (val > 40)
                    val = 40;
                q(axis, val);
                return;
            }
            q(axis, prm.meas.q);
        }

        //if found kilo and comma notation can be parsed to get number
        bool GetFreqFromString(ref string s, out Int32 ival)
        {
            // Uses the same character scan as GetFloatFromString, then rounds half up to a whole
            // number of hertz.
            ival = 0;
            int kflag = 0;
            string strval = "";
            foreach (char c in s)
            {
                if (((c >= '0') && (c <= '9')) || (c == '.') || (c == ','))
                {
                    if (c == ',')
                        strval += '.';
                    else
                        strval += c;
                }
                else
                {
                    if ((c == 'k') || (c == 'K'))
                    {
                        kflag = 1;
                        break;
                    }
                    if (c == ' ')
                        continue;
                    break;
                }
            }
            float fval = 0;
            if (float.TryParse(strval, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out fval))
            {
                if (kflag == 1)
                    fval *= 1000;
                // For example, "440.6 Hz" gives 441.1 and then 441, and "1,2 kHz" gives 1.2 × 1000
                // = 1200.5 and then 1200.
                ival = (Int32)(fval + 0.5f);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Stores the float as given but shows it rounded to an integer, so 440.4 is kept in
        /// f_start while the text reads "440 Hz".
        /// </summary>
        private void startfreq(int c, float fval)
        {
            Int32 ival = (Int32)(fval + 0.5f);
            prm.meas.f_start = fval;
            string str = ival.ToString(CultureInfo.InvariantCulture);
            str += " Hz";
            this.startfreqctrl.Text = str;
        }

        /// <summary>
        /// Steps down by 1 Hz and clamps to 20..20000. If the text can't be parsed, it is restored
        /// from f_start.
        /// </summary>
        private void startfreq_ValueDown(object sender, RoutedEventArgs e)
        {
            int axis = 0;
            Int32 ival;
            string str = this.startfreqctrl.Text;
            if (GetFreqFromString(ref str, out ival))
            {
                ival--;
                if (ival < 20)
                    ival = 20;
                else if (ival > 20000)
                    ival = 20000;
                startfreq(axis, ival);
                return;
            }
            startfreq(axis, prm.meas.f_start);
        }

        /// <summary>
        /// Steps up by 1 Hz, capped at 20000.
        /// </summary>
        private void startfreq_ValueUp(object sender, RoutedEventArgs e)
        {
            int axis = 0;
            Int32 ival;
            string str = this.startfreqctrl.Text;
            if (GetFreqFromString(ref str, out ival))
            {
                ival++;
                if (ival > 20000)
                    ival = 20000;
                startfreq(axis, ival);
                return;
            }
            startfreq(axis, prm.meas.f_start);
        }

        /// <summary>
        /// Clamps the typed value, so "5k" becomes 5000, "25k" becomes 20000 and "10" becomes 20.
        /// </summary>
        private void startfreq_ValueChanged(object sender, RoutedEventArgs e)
        {
            int axis = 0;
            Int32 ival;
            string str = this.startfreqctrl.Text;
            if (GetFreqFromString(ref str, out ival))
            {
                if (ival < 20)
                    ival = 20;
                else if (ival > 20000)
                    ival = 20000;
                startfreq(axis, ival);
                return;
            }
            startfreq(axis, prm.meas.f_start);
        }

        /// <summary>
        /// Works like startfreq but writes f_stop. Start and stop are clamped independently, and no
        /// step here compares one with the other.
        /// </summary>
        private void stopfreq(int c, float fval)
        {
            Int32 ival = (Int32)(fval + 0.5f);
            prm.meas.f_stop = fval;
            string str = ival.ToString(CultureInfo.InvariantCulture);
            str += " Hz";
            this.stopfreqctrl.Text = str;
        }

        private void stopfreq_ValueDown(object sender, RoutedEventArgs e)
        {
            int axis = 0;
            Int32 ival;
            string str = this.stopfreqctrl.Text;
            if (GetFreqFromString(ref str, out ival))
            {
                ival--;
                if (ival < 20)
                    ival = 20;
                else if (ival > 20000)
                    ival = 20000;
                stopfreq(axis, ival);
                return;
            }
            stopfreq(axis, prm.meas.f_stop);
        }

        private void stopfreq_ValueUp(object sender, RoutedEventArgs e)
        {
            int axis = 0;
            Int32 ival;
            string str = this.stopfreqctrl.Text;
            if (GetFreqFromString(ref str, out ival))
            {
                ival++;
                if (ival > 20000)
                    ival = 20000;
                stopfreq(axis, ival);
                return;
            }
            stopfreq(axis, prm.meas.f_stop);
        }

        private void stopfreq_ValueChanged(object sender, RoutedEventArgs e)
        {
            int axis = 0;
            Int32 ival;
            string str = this.stopfreqctrl.Text;
            if (GetFreqFromString(ref str, out ival))
            {
                if (ival < 20)
                    ival = 20;
                else if (ival > 20000)
                    ival = 20000;
                stopfreq(axis, ival);
                return;
            }
            stopfreq(axis, prm.meas.f_stop);
        }

        //Extract floating point from string with string input
        bool GetGainFromString(ref string s, out float fval)
        {
            // Unlike the other parsers, it keeps '-' so levels can be negative, and it has no kilo
            // suffix. For example, "-6,5 dB" gives -6.5. A '-' is kept wherever it appears, so
            // "3-4" fails to parse and the caller falls back to the stored level.
            fval = 0;
            string strval = "";
            foreach (char c in s)
            {
                if (((c >= '0') && (c <= '9')) || (c == '.') || (c == ',') || (c == '-'))
                {
                    if (c == ',')
                        strval += '.';
                    else
                        strval += c;
                }
                else
                {
                    if (c == ' ')
                        continue;
                    break;
                }
            }
            return float.TryParse(strval, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out fval);
        }

        /// <summary>
        /// Rounds to one decimal before storing and appends " dB". For example, -3.25 gives a
        /// stored value near -3.2 or -3.3 by double rounding of the float.
        /// </summary>
        private void level(int c, float fval)
        {
            prm.meas.level = (float)Math.Round((double)fval, 1);
            string str = prm.meas.level.ToString(CultureInfo.InvariantCulture) + " dB";
            this.levelctrl.Text = str;
        }
        /// <summary>
        /// Steps by 1 dB and clamps to -60..12, so "-59.5 dB" becomes -60.5 and then -60.
        /// </summary>
        private void level_ValueDown(object sender, RoutedEventArgs e)
        {
            int axis = 0;
            float val;
            string str = this.levelctrl.Text;
            if (GetGainFromString(ref str, out val))
            {
                val -= 1.0f;
                if (val < -60)
                    val = -60;
                else if (val > 12)
                    val = 12;
                level(axis, val);
                return;
            }
            level(axis, prm.meas.level);
        }

        private void level_ValueUp(object sender, RoutedEventArgs e)
        {
            int axis = 0;
            float val;
            string str = this.levelctrl.Text;
            if (GetGainFromString(ref str, out val))
            {
                val += 1.0f;
                if (val < -60)
                    val = -60;
                else if (val > 12)
                    val = 12;
                level(axis, val);
                return;
            }
            level(axis, prm.meas.level);
        }

        private void level_ValueChanged(object sender, RoutedEventArgs e)
        {
            int axis = 0;
            float val;
            string str = this.levelctrl.Text;
            if (GetGainFromString(ref str, out val))
            {
                if (val < -60)
                    val = -60;
                else if (val > 12)
                    val = 12;
                level(axis, val);
                return;
            }
            level(axis, prm.meas.level);
        }

        /// <summary>
        /// Builds only the controls declared in XAML. The values arrive later through SetParameter.
        /// </summary>
        public MeasurementParameter()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Loads p into the working field and the controls. Each setter it calls also writes its
        /// value back into prm.
        /// </summary>
        public void SetParameter(ref GPIPRM_MEAS p)
        {
            prm = p;

            // Bit 0x80 of the first channelmask byte drives chaButton and bit 0x40 drives
            // chbButton. Here the boxes are only ever set, never cleared.
            if ((prm.channelmask[0] & 0x80) != 0)
                chaButton.IsChecked = true;
            if ((prm.channelmask[0] & 0x40) != 0)
                chbButton.IsChecked = true;
            // A stored start below 20 Hz, such as 0, is shown and stored as 20 Hz. A stop below 20
            // Hz becomes 20000 Hz.
            if (prm.meas.f_start >= 20.0f)
                startfreq(0, prm.meas.f_start);
            else
                startfreq(0, 20.0f);
            if (prm.meas.f_stop >= 20.0f)
                stopfreq(0, prm.meas.f_stop);
            else
                stopfreq(0, 20000.0f);
            time(0, prm.meas.settletime);
            q(0, prm.meas.q);
            level(0, prm.meas.level);
            // Bit 25 (0x2000000) of the flag word drives soloctrl, and bit 26 (0x4000000) drives
            // prectrl.
            if ((prm.meas.id16_steps8_linear_solo_pre & 0x2000000) != 0)
                soloctrl.IsChecked = true;
            if ((prm.meas.id16_steps8_linear_solo_pre & 0x4000000) != 0)
                prectrl.IsChecked = true;
        }

        /// <summary>
        /// Returns prm, which holds the setters' edits and, after apply_Click, the rebuilt mask and
        /// flag bits.
        /// </summary>
        public GPIPRM_MEAS GetParameter()
        {
            return prm;
        }

        private void apply_Click(object sender, RoutedEventArgs e)
        {
            // Rebuilds the first channelmask byte from scratch, so its other bits end up zero.
            // With both boxes checked it becomes 0xC0.
            byte b = 0;
            if (chaButton.IsChecked == true)
                b |= (byte)0x80;
            if (chbButton.IsChecked == true)
                b |= (byte)0x40;
            prm.channelmask[0] = b;
            // Keeps every bit except bits 16–23 and writes 150 into that field (150 << 16 =
            // 0x960000).
            prm.meas.id16_steps8_linear_solo_pre = (prm.meas.id16_steps8_linear_solo_pre & unchecked((int)0xff00ffff)) | (150 << 16);
            // Sets or clears bit 25 to match soloctrl, and bit 26 below to match prectrl, leaving
            // the rest of the word as it was.
            if (soloctrl.IsChecked == true) 
                prm.meas.id16_steps8_linear_solo_pre |= 0x2000000;
            else 
                prm.meas.id16_steps8_linear_solo_pre &= ~0x2000000;
            if (prectrl.IsChecked == true)
                prm.meas.id16_steps8_linear_solo_pre |= 0x4000000;
            else
                prm.meas.id16_steps8_linear_solo_pre &= ~0x4000000;
            // A true DialogResult tells the caller to read the result through GetParameter.
            DialogResult = true;
            Close();
        }
    }
}
