using System.Windows;
using System.Windows.Controls;
using DSPControllerUI;

namespace RCM28RemoteAmpsUINET.InPlaceControls
{
    /// <summary>
    /// Chooses the GPI whose state drives a GPO (GPOPRM_GPI.index, 0-based over the device's
    /// DEVICE.NR_OF_GPIS * 2 GPI entries). A pick closes the dialog with true.
    /// </summary>
    public partial class GPIParameterDialog : System.Windows.Window
    {
        GPOPRM_GPI prm;

        public GPIParameterDialog()
        {
            this.InitializeComponent();
            for (int i = 0; i < DEVICE.NR_OF_GPIS * 2; i++)
                gpiList.Items.Add("GPI " + (i + 1));
        }

        public void SetParameter(ref GPOPRM_GPI p)
        {
            prm = p;
            gpiList.SelectedIndex = prm.index;
        }

        public GPOPRM_GPI GetParameter()
        {
            return prm;
        }

        private void GpiList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (this.IsLoaded && gpiList.SelectedIndex >= 0)
            {
                prm.index = (byte)gpiList.SelectedIndex;
                this.DialogResult = true;
                this.Close();
            }
        }
    }
}
