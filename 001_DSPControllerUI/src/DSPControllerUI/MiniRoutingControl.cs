using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;
using DSP;

namespace DSPControllerUI
{
    /// <summary>
    /// Routing switch of the signal flow view, for the 035 MiniRoutingControl.xaml: one switch with
    /// three positions in bits 6 and 7 of MROUTING.flags. The 035 code behind talks to the DSP panel's
    /// DeviceLibrary; this one sends the routing to the RCM28DSPUI host, and UpdateSwitch and Paste are
    /// public, as the interface (SetPtrData ROUTING) and the preset paste call them.
    /// </summary>
    public partial class MiniRoutingControl : UserControl
    {
        [DllImport("RCM28DSPUI", EntryPoint = "fnPtrCommand")]
        static extern int fnPtrCommand(Int64 h, CMD cmd, int c, int idx, ref MROUTING r);

        // el[0, 0..2] are the bottom, centre and top ellipses.
        Ellipse[,] el = new Ellipse[1, 3];
        Line[] l = new Line[1];

        public DEVICE globaldevicedata;

        public MiniRoutingControl()
        {
            this.InitializeComponent();
            el[0, 0] = e11;
            el[0, 1] = e13;
            el[0, 2] = e12;
            l[0] = l1;
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            UpdateSwitch(0);
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue && globaldevicedata != null)
                UpdateSwitch(0);
        }

        /// <summary>0x40 is top, 0xC0 centre, 0x80 bottom; any other value leaves every ellipse dark.</summary>
        public void UpdateSwitch(int c)
        {
            switch (globaldevicedata.routing[c].flags & 0xc0)
            {
                case 0x80: el[c, 2].Fill = Brushes.Black; el[c, 1].Fill = Brushes.Black; el[c, 0].Fill = l[c].Stroke; l[c].Y1 = ((l[c].Parent as Grid).Height - 10); break;
                case 0x40: el[c, 2].Fill = l[c].Stroke; el[c, 1].Fill = Brushes.Black; el[c, 0].Fill = Brushes.Black; l[c].Y1 = 10; break;
                case 0xC0: el[c, 2].Fill = Brushes.Black; el[c, 1].Fill = l[c].Stroke; el[c, 0].Fill = Brushes.Black; l[c].Y1 = (l[c].Parent as Grid).Height / 2; break;
                default: el[c, 0].Fill = Brushes.Black; el[c, 1].Fill = Brushes.Black; el[c, 2].Fill = Brushes.Black; break;
            }
        }

        /// <summary>The ellipse Tag is channel*10 + position; position p sets flags to p &lt;&lt; 6.</summary>
        private void e_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            int i = int.Parse((sender as Ellipse).Tag.ToString());
            int c = (i / 10) - 1;
            globaldevicedata.routing[c].flags = (short)((i % 10) << 6);
            UpdateSwitch(c);
            fnPtrCommand(globaldevicedata.hdev, CMD.ROUTING, c, 0, ref globaldevicedata.routing[c]);
        }

        public void Paste(ref MROUTING[] routing)
        {
            for (int j = 0; j < 1; j++)
            {
                globaldevicedata.routing[j] = routing[j];
                UpdateSwitch(j);
                fnPtrCommand(globaldevicedata.hdev, CMD.ROUTING, j, 0, ref globaldevicedata.routing[j]);
            }
        }
    }
}
