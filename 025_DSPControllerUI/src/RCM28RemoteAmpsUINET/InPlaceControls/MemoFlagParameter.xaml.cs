/*
 * Edits 16 rows of memo flags against the clear and toggle fields of a GPIPRM_MEMO value, with
 * three mutually exclusive check boxes per row. SetParameter stores the value and checks boxes to
 * match it. The click handlers keep at most one box per row checked. apply_Click writes the boxes
 * back into the stored value and closes with a true DialogResult, so callers read GetParameter
 * after the dialog reports success.
 */
using System.Windows;
using System.Windows.Controls;

namespace RCM28RemoteAmpsUINET.InPlaceControls
{
    /// <summary>
    /// MemoFlagParameter.xaml の相互作用ロジック
    /// </summary>
    public partial class MemoFlagParameter : System.Windows.Window
    {
        /// <summary>
        /// Holds the value given to SetParameter and changes only in apply_Click, so GetParameter
        /// returns edited flags only after Apply.
        /// </summary>
        DSPControllerUI.GPIPRM_MEMO prm;

        CheckBox[] clear;
        CheckBox[] set;
        CheckBox[] toggle;

        public MemoFlagParameter()
        {
            this.InitializeComponent();

            // Position i in each array is row i. The click handlers find a row through the box's
            // Tag, so each Tag must parse as an int from 0 to 15 or the parse or the indexing
            // throws.
            clear = new CheckBox[16] { c1, c2, c3, c4, c5, c6, c7, c8,
                c9, c10, c11, c12, c13, c14, c15, c16 };
            set = new CheckBox[16] { s1, s2, s3, s4, s5, s6, s7, s8,
                s9, s10, s11, s12, s13, s14, s15, s16 };
            toggle = new CheckBox[16] { t1, t2, t3, t4, t5, t6, t7, t8,
                t9, t10, t11, t12, t13, t14, t15, t16 };
        }

        public void SetParameter(ref DSPControllerUI.GPIPRM_MEMO p)
        {
            prm = p;

            for (int i = 0; i < clear.Length; i++)
            {
                // A row with both flags shows as the set box, so set is stored as clear plus
                // toggle. A row with neither flag checks nothing and leaves the boxes as the XAML
                // set them.
                if (DSPControllerUI.BIT.getonebit(ref prm.clear, i) &&
                    DSPControllerUI.BIT.getonebit(ref prm.toggle, i))
                {
                    set[i].IsChecked = true;
                }
                else if (DSPControllerUI.BIT.getonebit(ref prm.clear, i))
                {
                    clear[i].IsChecked = true;
                }
                else if (DSPControllerUI.BIT.getonebit(ref prm.toggle, i))
                {
                    toggle[i].IsChecked = true;
                }
            }
        }

        public DSPControllerUI.GPIPRM_MEMO GetParameter()
        {
            return prm;
        }

        private void apply_Click(object sender, RoutedEventArgs e)
        {
            for (int i = 0; i < clear.Length; i++)
            {
                // The set box is tested first, so if several boxes in a row were checked, set wins
                // over clear and clear wins over toggle.
                if (set[i].IsChecked == true)
                {
                    DSPControllerUI.BIT.setonebit(ref prm.clear, i, true);
                    DSPControllerUI.BIT.setonebit(ref prm.toggle, i, true);
                }
                else if (clear[i].IsChecked == true)
                {
                    DSPControllerUI.BIT.setonebit(ref prm.clear, i, true);
                    DSPControllerUI.BIT.setonebit(ref prm.toggle, i, false);
                }
                else if (toggle[i].IsChecked == true)
                {
                    DSPControllerUI.BIT.setonebit(ref prm.clear, i, false);
                    DSPControllerUI.BIT.setonebit(ref prm.toggle, i, true);
                }
                else
                {
                    DSPControllerUI.BIT.setonebit(ref prm.clear, i, false);
                    DSPControllerUI.BIT.setonebit(ref prm.toggle, i, false);
                }
            }
            this.DialogResult = true;
            this.Close();
        }

        private void s_Clicked(object sender, RoutedEventArgs e)
        {
            CheckBox ck = sender as CheckBox;
            int idx = int.Parse(ck.Tag.ToString());
            // Only checking a box clears the other two in its row. Unchecking leaves the row
            // empty, which apply_Click stores as neither flag.
            if (ck.IsChecked == true)
            {
                clear[idx].IsChecked = false;
                toggle[idx].IsChecked = false;
            }
        }

        private void c_Clicked(object sender, RoutedEventArgs e)
        {
            CheckBox ck = sender as CheckBox;
            int idx = int.Parse(ck.Tag.ToString());
            if (ck.IsChecked == true)
            {
                set[idx].IsChecked = false;
                toggle[idx].IsChecked = false;
            }
        }

        private void t_Clicked(object sender, RoutedEventArgs e)
        {
            CheckBox ck = sender as CheckBox;
            int idx = int.Parse(ck.Tag.ToString());
            if (ck.IsChecked == true)
            {
                clear[idx].IsChecked = false;
                set[idx].IsChecked = false;
            }
        }
    }
}
