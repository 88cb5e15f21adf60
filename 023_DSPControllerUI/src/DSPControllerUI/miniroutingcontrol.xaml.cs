/*
 * Shows which input feeds one output channel, whose index comes from Tag. Update uses the failover
 * bit of the latest meter reading to choose either the failover or the primary input-selection
 * bitmask. It then shows the label and source label of that input, "MIX" when several bits are
 * set, or "-" when none are. It also colours the primary and failover markers green or gray to
 * show which path is active.
 */
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Shapes;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for MiniRoutingControl.xaml
    /// </summary>
    public partial class MiniRoutingControl : UserControl
    {
        public DEVICE globaldevicedata;

        Ellipse[,] el = new Ellipse[8, 3];
        Line[] l = new Line[8];

        int fingerprint = 0;

        [DllImport("TGXRemoteAmpsUI", EntryPoint = "fnPtrCommand")]
        static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref DSP.MROUTING ptr);

        public MiniRoutingControl()
        {
            InitializeComponent();
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
        }

        public void Update()
        {
            int i = int.Parse(Tag.ToString());

            bool fo = BIT.getonebit(ref globaldevicedata.supermeter_reading.failover, i);
            byte[] cb = fo ? globaldevicedata.selection[i].failover : globaldevicedata.selection[i].primary;

            string la = "-";
            string ls = "-";

            // A second search after the first set bit tells one input from a mix. For example,
            // bits {3} show input 3's labels, while bits {3, 7} show "MIX".
            int b = BIT.findonebitset(ref cb, 0, 20);
            if (b > -1)
            {
                if (BIT.findonebitset(ref cb, b + 1, 20) < 0)
                {
                    la = globaldevicedata.inputlabel[b];
                    ls = globaldevicedata.devicesetting.input.source_label[b].str;
                }
                else
                {
                    la = "MIX";
                }
            }

            input.Content = la;
            // The label's content must be a TextBlock, since the text is written through this
            // cast.
            TextBlock tb = label.Content as TextBlock;
            tb.Text = ls;

            if (fo)
            {
                primary.Background = (Brush)this.FindResource("minicontrolgray");
                failover.Background = (Brush)this.FindResource("minicontrolgreen");
            }
            else
            {
                primary.Background = (Brush)this.FindResource("minicontrolgreen");
                failover.Background = (Brush)this.FindResource("minicontrolgray");
            }
        }
    }
}
