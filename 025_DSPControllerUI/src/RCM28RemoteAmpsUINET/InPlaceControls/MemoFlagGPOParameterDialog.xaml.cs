/*
 * Edits a GPO memo-flag condition through two rows of 16 checkboxes built in the constructor.
 * SetParameter stores the parameter in prm and mirrors its mask and value bits into the boxes.
 * apply_Click writes the boxes back into prm and closes with true, after which GetParameter
 * returns the edited parameter.
 */
using System.Windows;
using System.Windows.Controls;
using DSPControllerUI;

namespace RCM28RemoteAmpsUINET.InPlaceControls
{
    /// <summary>
    /// GPO condition on the 16 memo flags (GPOPRM_MEMO): bit i of mask selects flag i+1, bit i of
    /// value the state it must have. The GPO counterpart of MemoFlagParameter.
    /// </summary>
    public partial class MemoFlagGPOParameterDialog : System.Windows.Window
    {
        GPOPRM_MEMO prm;
        CheckBox[] mask = new CheckBox[16];
        CheckBox[] value = new CheckBox[16];

        public MemoFlagGPOParameterDialog()
        {
            this.InitializeComponent();
            for (int i = 0; i < 16; i++)
            {
                // Only the mask boxes are labelled with the flag number; the value box at the same
                // index is unlabelled.
                maskrow.Children.Add(mask[i] = new CheckBox { Content = (i + 1).ToString(), Margin = new Thickness(2) });
                valuerow.Children.Add(value[i] = new CheckBox { Margin = new Thickness(2) });
            }
        }

        public void SetParameter(ref GPOPRM_MEMO p)
        {
            prm = p;
            for (int i = 0; i < 16; i++)
            {
                mask[i].IsChecked = BIT.getonebit(ref prm.mask, i);
                value[i].IsChecked = BIT.getonebit(ref prm.value, i);
            }
        }

        public GPOPRM_MEMO GetParameter()
        {
            return prm;
        }

        private void apply_Click(object sender, RoutedEventArgs e)
        {
            for (int i = 0; i < 16; i++)
            {
                // An unchecked or indeterminate box clears the bit, because only IsChecked == true
                // sets it.
                BIT.setonebit(ref prm.mask, i, mask[i].IsChecked == true);
                BIT.setonebit(ref prm.value, i, value[i].IsChecked == true);
            }
            this.DialogResult = true;
            this.Close();
        }
    }
}
