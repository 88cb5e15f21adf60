/*
 * Draws and sets the source switch for six output routes, keeping the state in
 * globaldevicedata.routing. Each route has three ellipses and a line, and the top two bits of its
 * flags choose which ellipse is lit and where the line starts. OnTimer redraws from the cache when
 * lParam is 0, and otherwise re-reads every route when lParam changes. Clicks and Paste update the
 * cache, redraw, then write to the device.
 */
#pragma warning disable 1591

namespace DSPControllerUI
{
	using System;
	using System.Windows;
	using System.Windows.Controls;
	using System.Windows.Input;
	using System.Windows.Media;
	using System.Windows.Shapes;

	/// <summary>
	/// Interaction logic for MiniRoutingControl.xaml
	/// </summary>
	public partial class MiniRoutingControl : UserControl
	{
		#region local data
		UInt32 fingerprint;
		public DEVICE globaldevicedata;
		/// <summary>
		/// Row is the route index. Columns 0, 1 and 2 hold the ellipses shown for flag values 0x80,
		/// 0xC0 and 0x40.
		/// </summary>
		Ellipse[,] el = new Ellipse[6,3];
		Line[] l = new Line[6];
		#endregion
		public MiniRoutingControl()
		{
			this.InitializeComponent();
			el[0, 0] = e11; el[0, 1] = e13; el[0, 2] = e12; l[0] = l1;
			el[1, 0] = e21; el[1, 1] = e23; el[1, 2] = e22; l[1] = l2;
			el[2, 0] = e31; el[2, 1] = e33; el[2, 2] = e32; l[2] = l3;
			el[3, 0] = e41; el[3, 1] = e43; el[3, 2] = e42; l[3] = l4;
			el[4, 0] = e51; el[4, 1] = e53; el[4, 2] = e52; l[4] = l5;
			el[5, 0] = e61; el[5, 1] = e63; el[5, 2] = e62; l[5] = l6;

		}
		void UserControl_Loaded(object sender, RoutedEventArgs e)
		{
		}
		private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
			if ((Boolean)e.NewValue == true)
			{
				OnTimer(0, 0);
			}
		}
		private void UpdateSwitch(int c)
		{
			switch (globaldevicedata.routing[c].flags & 0xc0)
			{
				case 0x80:
					el[c, 2].Fill = Brushes.Black;
					el[c, 1].Fill = Brushes.Black;
					el[c, 0].Fill = l[c].Stroke;
					l[c].Y1 = ((l[c].Parent as Grid).Height) - 10;
					break;
				case 0x40:
					el[c, 2].Fill = l[c].Stroke;
					el[c, 1].Fill = Brushes.Black;
					el[c, 0].Fill = Brushes.Black;
					l[c].Y1 = 10;
					break;
				case 0xc0:
					el[c, 2].Fill = Brushes.Black;
					el[c, 1].Fill = l[c].Stroke;
					el[c, 0].Fill = Brushes.Black;
					l[c].Y1 = (l[c].Parent as Grid).Height /2;
					break;
				default:
					el[c, 0].Fill = Brushes.Black;
					el[c, 1].Fill = Brushes.Black;
					el[c, 2].Fill = Brushes.Black;
					break;
			}
		}

		public int OnTimer(int wParam, int lParam)
		{
			if (globaldevicedata == null) return 0;
			Int32 flag;
			if (lParam == 0)
			{
				for (int i = 0; i < 6; i++)
				{
					UpdateSwitch(i);
				}
				return 0;
			}

			if (fingerprint == (UInt32)lParam) return 0;
			fingerprint = (UInt32)lParam;
			bool ch = false;
			for (int i = 0; i < 6; i++)
			{
				flag = DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, DATATYPE.MROUTING, i, 0, ref globaldevicedata.routing[i]);
				// A route is redrawn only when its read returns 1, so a failed read keeps the last
				// picture.
				if ((flag == 1) || ch)
				{
					UpdateSwitch(i);
				}
			}
			return 0;
		}
		private void e_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
		{
			Ellipse ee = sender as Ellipse;
			// Tag encodes route and switch as two digits. For example, 23 gives route index 1 and
			// switch 3, and flags become 3 << 6 = 0xC0.
			Int32 foo = Int32.Parse(ee.Tag.ToString());
			Int32 outchnr = (foo / 10)-1;
			Int32 swtch = foo % 10;
			// The whole flags value is replaced, so any bits other than the switch bits are
			// cleared.
			globaldevicedata.routing[outchnr].flags = (Int16)(swtch << 6);
			UpdateSwitch(outchnr);
			DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.MROUTING, outchnr, 0, ref globaldevicedata.routing[outchnr]);
		}
		public void Paste(ref DSP.MROUTING[] routing)
		{
			// Expects at least six entries. Each route is redrawn before its write, whatever the
			// write returns.
			for (Int32 i = 0; i < 6; i++)
			{
				globaldevicedata.routing[i] = routing[i];
				UpdateSwitch(i);
				DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.MROUTING, i, 0, ref globaldevicedata.routing[i]);
			}
		}
	}
}
