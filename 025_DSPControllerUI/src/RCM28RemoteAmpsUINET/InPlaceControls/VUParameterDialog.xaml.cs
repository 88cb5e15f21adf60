/*
 * Dialog that edits a VU parameter block. SetParameter loads the block and ticks toggle buttons
 * from its bit masks. The level text box is parsed, clamped to -60..12 dB and written back as "N
 * dB" and into the block. Apply rebuilds the masks from the buttons and closes with DialogResult
 * true, after which the caller reads the block with GetParameter.
 */
using System;
using System.Windows;
using System.Windows.Controls.Primitives;

namespace RCM28RemoteAmpsUINET.InPlaceControls
{
    /// <summary>
    /// Interaction logic for VUParameterDialog.xaml
    /// </summary>
    public partial class VUParameterDialog : Window
    {
        private DSPControllerUI.GPOPRM_VU prm;

        public VUParameterDialog()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Collects digits and sign characters, skips spaces and stops at the first other
        /// character, then parses the result as an integer. "-12 dB" yields "-12" and -12, and "1
        /// 2" yields 12. Text with no leading digits, such as "dB", leaves an empty string and
        /// returns false.
        /// </summary>
        bool GetGainFromString(ref string s, out int fval)
        {
            fval = 0;
            string cad = "";
            foreach (char c in s)
            {
                if ((c >= '0' && c <= '9') || c == '-' || c == '+')
                {
                    cad += c;
                }
                else if (c == ' ')
                {
                    continue;
                }
                else
                {
                    break;
                }
            }
            return int.TryParse(cad, System.Globalization.NumberStyles.AllowLeadingWhite | System.Globalization.NumberStyles.AllowTrailingWhite | System.Globalization.NumberStyles.AllowLeadingSign | System.Globalization.NumberStyles.AllowDecimalPoint | System.Globalization.NumberStyles.AllowThousands | System.Globalization.NumberStyles.AllowExponent, System.Globalization.CultureInfo.InvariantCulture, out fval);
        }

        /// <summary>
        /// Keeps the text box and prm.db in step; every edit path ends here.
        /// </summary>
        private void level(sbyte val)
        {
            String s = val.ToString(System.Globalization.CultureInfo.InvariantCulture);
            s += " dB";
            levelctrl.Text = s;
            prm.db = val;
        }

        /// <summary>
        /// Steps down one dB and clamps, so "-60 dB" gives -61 and then -60 again. Unparsable text
        /// is replaced by the last stored prm.db value.
        /// </summary>
        private void level_ValueDown(object sender, RoutedEventArgs e)
        {
            int val;
            String s = levelctrl.Text;
            if (GetGainFromString(ref s, out val))
            {
                val -= 1;
                if (val < -60)
                {
                    val = -60;
                }
                else if (val > 12)
                {
                    val = 12;
                }
                level((sbyte)val);
            }
            else
            {
                level(prm.db);
            }
        }

        private void level_ValueUp(object sender, RoutedEventArgs e)
        {
            int val;
            String s = levelctrl.Text;
            if (GetGainFromString(ref s, out val))
            {
                val += 1;
                if (val < -60)
                {
                    val = -60;
                }
                else if (val > 12)
                {
                    val = 12;
                }
                level((sbyte)val);
            }
            else
            {
                level(prm.db);
            }
        }

        /// <summary>
        /// Typed values are clamped the same way, so "20" becomes "12 dB" and the cast to sbyte
        /// always stays in range.
        /// </summary>
        private void level_ValueChanged(object sender, RoutedEventArgs e)
        {
            int val;
            String s = levelctrl.Text;
            if (GetGainFromString(ref s, out val))
            {
                if (val < -60)
                {
                    val = -60;
                }
                else if (val > 12)
                {
                    val = 12;
                }
                level((sbyte)val);
            }
            else
            {
                level(prm.db);
            }
        }

        public DSPControllerUI.GPOPRM_VU GetParameter()
        {
            return prm;
        }

        /// <summary>
        /// Bits 7 and 6 of channelmask[0] select channels A and B; bits 7 to 4 of selection select
        /// input, output, peak limiter and temperature limiter. Only set bits tick a button, so
        /// buttons for clear bits keep whatever state they already have.
        /// </summary>
        public void SetParameter(ref DSPControllerUI.GPOPRM_VU p)
        {
            prm = p;
            if ((prm.channelmask[0] & (1 << 7)) != 0)
            {
                chaButton.IsChecked = true;
            }
            if ((prm.channelmask[0] & (1 << 6)) != 0)
            {
                chbButton.IsChecked = true;
            }
            if ((prm.selection & (1 << 7)) != 0)
            {
                inputcrtl.IsChecked = true;
            }
            if ((prm.selection & (1 << 6)) != 0)
            {
                outputcrtl.IsChecked = true;
            }
            if ((prm.selection & (1 << 5)) != 0)
            {
                peaklimitercrtl.IsChecked = true;
            }
            if ((prm.selection & (1 << 4)) != 0)
            {
                templimitercrtl.IsChecked = true;
            }
            level(prm.db);
        }

        private void apply_Click(object sender, RoutedEventArgs e)
        {
            // Clears both masks first, so every bit not represented by a button ends up zero. With
            // channel A and output checked, channelmask[0] becomes 0x80 and selection 0x40.
            prm.channelmask[0] = 0;
            prm.selection = 0;
            if(chaButton.IsChecked == true)
            { 
                prm.channelmask[0] |= (1 << 7);
            }
            if (chbButton.IsChecked == true)
            { 
                prm.channelmask[0] |= (1 << 6);
            }
            if (inputcrtl.IsChecked == true)
            { 
                prm.selection |= (1 << 7);
            }
            if (outputcrtl.IsChecked == true)
            { 
                prm.selection |= (1 << 6);
            }
            if (peaklimitercrtl.IsChecked == true)
            { 
                prm.selection |= (1 << 5);
            }
            if (templimitercrtl.IsChecked == true)
            { 
                prm.selection |= (1 << 4);
            }
            DialogResult = true;
            Close();
        }
    }
}
