/*
 * Shows two factory and thirty user preset flags of a GPOPRM_PRESET value as check boxes.
 * SetParameter stores the value and checks the boxes whose flags are on. apply_Click only closes
 * with a true DialogResult. GetParameter then writes every box state into the stored factory and
 * user fields before returning them.
 */
using System.Windows;
using System.Windows.Controls;
namespace RCM28RemoteAmpsUINET.InPlaceControls
{
    /// <summary>
    /// PresetGPOParameterDialog.xaml の相互作用ロジック
    /// </summary>
    public partial class PresetGPOParameterDialog : System.Windows.Window
    {
        DSPControllerUI.GPOPRM_PRESET prm;

        /// <summary>
        /// Position i in each array drives flag i of factory or user. The sizes 2 and 30 set how
        /// many flags are read and written.
        /// </summary>
        CheckBox[] fctrls = new CheckBox[2];
        CheckBox[] uctrls = new CheckBox[30];

        public PresetGPOParameterDialog()
        {
            this.InitializeComponent();

            fctrls[0] = f1;
            fctrls[1] = f2;

            // Each box uN lands at index N-1, for example u11 at 10 and so flag 10 of user. The
            // assignments are only interleaved by tens.
            uctrls[0] = u1;
            uctrls[10] = u11;
            uctrls[20] = u21;
            uctrls[1] = u2;
            uctrls[11] = u12;
            uctrls[21] = u22;
            uctrls[2] = u3;
            uctrls[12] = u13;
            uctrls[22] = u23;
            uctrls[3] = u4;
            uctrls[13] = u14;
            uctrls[23] = u24;
            uctrls[4] = u5;
            uctrls[14] = u15;
            uctrls[24] = u25;
            uctrls[5] = u6;
            uctrls[15] = u16;
            uctrls[25] = u26;
            uctrls[6] = u7;
            uctrls[16] = u17;
            uctrls[26] = u27;
            uctrls[7] = u8;
            uctrls[17] = u18;
            uctrls[27] = u28;
            uctrls[8] = u9;
            uctrls[18] = u19;
            uctrls[28] = u29;
            uctrls[9] = u10;
            uctrls[19] = u20;
            uctrls[29] = u30;
        }

        public DSPControllerUI.GPOPRM_PRESET GetParameter()
        {
            // Every flag in range is written, off ones included, so the result mirrors the boxes
            // exactly, and repeated calls give the same result.
            for (int i = 0; i < fctrls.Length; i++)
            {
                if (fctrls[i].IsChecked == true)
                {
                    DSPControllerUI.BIT.setonebit(ref prm.factory, i, true);
                }
                else
                {
                    DSPControllerUI.BIT.setonebit(ref prm.factory, i, false);
                }
            }

            for (int i = 0; i < uctrls.Length; i++)
            {
                if (uctrls[i].IsChecked == true)
                {
                    DSPControllerUI.BIT.setonebit(ref prm.user, i, true);
                }
                else
                {
                    DSPControllerUI.BIT.setonebit(ref prm.user, i, false);
                }
            }

            return prm;
        }

        public void SetParameter(ref DSPControllerUI.GPOPRM_PRESET p)
        {
            prm = p;

            for (int i = 0; i < fctrls.Length; i++)
            {
                // Boxes are only checked here, never unchecked, so a flag that is off leaves its
                // box as the XAML set it.
                if (DSPControllerUI.BIT.getonebit(ref prm.factory, i))
                {
                    fctrls[i].IsChecked = true;
                }
            }

            for (int i = 0; i < uctrls.Length; i++)
            {
                if (DSPControllerUI.BIT.getonebit(ref prm.user, i))
                {
                    uctrls[i].IsChecked = true;
                }
            }
        }

        private void apply_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = true;
            this.Close();
        }
    }
}
