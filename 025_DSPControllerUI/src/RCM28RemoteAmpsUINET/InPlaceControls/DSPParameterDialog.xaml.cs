using System.Windows;
using System.Windows.Controls;
using DSPControllerUI;

namespace RCM28RemoteAmpsUINET.InPlaceControls
{
    /// <summary>
    /// The DSP parameter a GPI function or GPO condition acts on (GPIOPRM_PRM): channels A/B in
    /// bits 0x80/0x40 of channelmask[0], type 0 device, 1 input, 2 output, and idx into the matching
    /// command table, as CFG.MakeStringFromGPIOPRM_PRM reads them. The value bytes are kept.
    /// </summary>
    public partial class DSPParameterDialog : System.Windows.Window
    {
        GPIOPRM_PRM prm;
        string[][] cmds;

        public DSPParameterDialog()
        {
            this.InitializeComponent();
        }

        public void SetParameter(ref string[] inputcmds, ref string[] outputcmds, ref string[] devicecmds, ref GPIOPRM_PRM p)
        {
            prm = p;
            cmds = new string[][] { devicecmds, inputcmds, outputcmds };
            chaButton.IsChecked = (prm.channelmask[0] & 0x80) != 0;
            chbButton.IsChecked = (prm.channelmask[0] & 0x40) != 0;
            typectrl.SelectedIndex = prm.type < 3 ? prm.type : 0;
            cmdList.SelectedIndex = prm.idx;
        }

        public GPIOPRM_PRM GetParameter()
        {
            return prm;
        }

        private void type_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            cmdList.ItemsSource = cmds[typectrl.SelectedIndex];
        }

        private void apply_Click(object sender, RoutedEventArgs e)
        {
            byte mask = 0;
            if (chaButton.IsChecked == true)
                mask |= 0x80;
            if (chbButton.IsChecked == true)
                mask |= 0x40;
            prm.channelmask[0] = mask;
            prm.type = (byte)typectrl.SelectedIndex;
            prm.idx = (byte)(cmdList.SelectedIndex < 0 ? 0 : cmdList.SelectedIndex);
            this.DialogResult = true;
            this.Close();
        }
    }
}
