/*
 * Shows and sets the routing switch of a single routing channel: three ellipses mark the
 * positions, and one end of a line moves to the chosen one. The position is held in bits 6 and 7
 * of globaldevicedata.routing flags. Clicks and Paste set those flags, redraw the switch and write
 * it to the device. OnTimer either redraws from the cache when lParam is 0 or re-reads the device
 * when the fingerprint changes.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;
using DSP;

namespace DSPControllerUI {
	public partial class MiniRoutingControl : UserControl {

        Ellipse[,] el = new Ellipse[1, 3];
		Line[] l = new Line[1];


		public DEVICE globaldevicedata;
		private int fingerprint;

		public MiniRoutingControl() {
			this.InitializeComponent();

			// Column 1 is e13 and column 2 is e12, and UpdateSwitch picks them by column.
			el[0, 0] = e11;
			el[0, 1] = e13;
			el[0, 2] = e12;

			l[0] = l1;

		}

		private void UserControl_Loaded(object sender, RoutedEventArgs e) {

			for (int j = 0; j < 1; j++) {
				UpdateSwitch(j);
			}
		}

		private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e) {
			if ((bool)e.NewValue) {
                OnTimer(0, 0);
            }
		}

		private void UpdateSwitch(int c) {
			// Only bits 6 and 7 count: 0x80 lights column 0 and moves the line end near the
			// bottom, 0x40 lights column 2 at the top, and 0xC0 lights column 1 in the middle. 0
			// darkens all three and leaves the line where it is.
			int data = globaldevicedata.routing[c].flags & 0xc0;
			switch (data) {
				case 0x80: el[c, 2].Fill = Brushes.Black; el[c, 1].Fill = Brushes.Black; el[c, 0].Fill = l[c].Stroke; l[c].Y1 = ((l[c].Parent as Grid).Height - 10); break;
				case 0x40: el[c, 2].Fill = l[c].Stroke; el[c, 1].Fill = Brushes.Black; el[c, 0].Fill = Brushes.Black; l[c].Y1 = 10; break;
				case 0xC0: el[c, 2].Fill = Brushes.Black; el[c, 1].Fill = l[c].Stroke; el[c, 0].Fill = Brushes.Black; l[c].Y1 = (l[c].Parent as Grid).Height / 2; break;
				default: el[c, 0].Fill = Brushes.Black; el[c, 1].Fill = Brushes.Black; el[c, 2].Fill = Brushes.Black; break;
			}
		}

		public int OnTimer(int wParam, int lParam) {

			if (globaldevicedata == null) return 0;

			if (lParam == 0) {
				for (int j = 0; j < 1; j++) {
					UpdateSwitch(j);
				}
				return 0;
			}

			if (fingerprint == lParam) return 0;
			fingerprint = lParam;

			bool msglog = false;
			for (int j = 0; j < 1; j++) {
				int i = DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, DATATYPE.MROUTING, j, 0, ref globaldevicedata.routing[j]);
				if (i == 1 || msglog) {
					UpdateSwitch(j);
				}
            }
			return 0;
		}

		private void e_MouseLeftButtonDown(object sender, MouseButtonEventArgs e) {
			Ellipse el = (sender as Ellipse);
			int i = int.Parse(el.Tag.ToString());
			// Tag 12 gives channel 0 and position 2, so flags become 2 << 6 = 0x80; the whole
			// flags value is replaced, not just those two bits.
			int c = (i / 10) - 1;
			int p = i % 10; // position
			globaldevicedata.routing[c].flags = (short)(p << 6);

			UpdateSwitch(c);

			DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.MROUTING, c, 0, ref globaldevicedata.routing[c]);

		}

		public void Paste(ref MROUTING[] routing) {
			for (int j = 0; j < 1; j++) {
				globaldevicedata.routing[j] = routing[j];

				UpdateSwitch(j);

				DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.MROUTING, j, 0, ref globaldevicedata.routing[j]);
			}

		}

	}
}
