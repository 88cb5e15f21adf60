/*
 * Shows which input feeds one routing slot, chosen by the control's Tag, and whether its primary
 * or failover selection is active. Update reads the slot's failover bit from the meter reading in
 * the shared DEVICE and takes the matching selection bitmask. From that mask it fills the input
 * and source labels and the highlight colours. globaldevicedata must be set, and Tag must hold an
 * integer, before Update is called.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shapes;
using System.Windows.Media;
using System.Runtime.InteropServices;
using DSP;

namespace DSPControllerUI
{
	/// <summary>
	/// Interaction logic for MiniRoutingControl.xaml
	/// </summary>
    public partial class MiniRoutingControl : UserControl
    {
        #region(DEPENENCY PROPERTIES)
        public DEVICE globaldevicedata;
        Ellipse[,] el = new Ellipse[1, 3];
		Line[] l = new Line[1];
		private int fingerprint;

		[DllImport("TGXDSPUI")]
		private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref MROUTING ptr);

		#endregion


		public MiniRoutingControl()
		{
			this.InitializeComponent();
		}

		private void UserControl_Loaded(object sender, RoutedEventArgs e)
		{
		}
		private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
		}

        public void Update()
        {
            #region(update input label and showing in leds)
            int n = int.Parse(Tag.ToString());

            bool b = BIT.getonebit(ref globaldevicedata.supermeter_reading.failover, n);
            byte[] cc;
			if (b == true)
			{
                cc = globaldevicedata.selection[n].failover;
			}
			else
			{
                cc = globaldevicedata.selection[n].primary;
			}
            string l = "-";
            string s = "-";
            // Searches the mask for set bits. With no bit set, both labels stay "-". With exactly
            // one bit i set, the labels show input i's label and source label. If a second bit is
            // set after it, the input shows "MIX" and the source stays "-".
            int i = BIT.findonebitset(ref cc, 0, 20);
            if (i > -1)
            {
                if (BIT.findonebitset(ref cc, i + 1, 20) < 0)
                {
                    l = globaldevicedata.inputlabel[i];
                    s = globaldevicedata.devicesetting.input.source_label[i].str;
                }
                else l = "MIX";
            }
            input.Content = l;
            TextBlock tb = label.Content as TextBlock;
            tb.Text = s;



            // Green marks the active selection and gray the inactive one; both brushes are looked
            // up as resources by key.
            if (b == true)
            {
                primary.Background = (Brush)FindResource("minicontrolgray");
                failover.Background = (Brush)FindResource("minicontrolgreen");
            }
            else
            {
                primary.Background = (Brush)FindResource("minicontrolgreen");
                failover.Background = (Brush)FindResource("minicontrolgray");
            }
            #endregion
        }
	}
}
