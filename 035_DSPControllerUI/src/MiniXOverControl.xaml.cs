/*
 * A WPF user control draws a small crossover response curve for one device channel and shows three
 * status indicators. A resize sizes the coefficient table and point list to the diagram's pixel
 * width. OnTimer then recomputes the channel parameters, the per-pixel magnitudes, the polyline
 * and the indicators from globaldevicedata. A nonzero lParam is treated as a change fingerprint,
 * and the channel's settings are re-read from the device only when it differs from the last one.
 * Copy and paste move the channel's XOVEREXPARAMETER through the clipboard as raw marshalled
 * bytes; paste also writes it back to the device.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace DSPControllerUI
{
	/// <summary>
	/// Interaction logic for MiniXOverControl.xaml
	/// </summary>
	public partial class MiniXOverControl : UserControl
	{

		#region Properties

		/// <summary>
		/// Channel indexes globaldevicedata.xoverarray; with no default given in the metadata it
		/// starts at 0.
		/// </summary>
		static public readonly DependencyProperty ChannelProperty = DependencyProperty.Register("Channel", typeof(int), typeof(MiniXOverControl), new FrameworkPropertyMetadata());
		/// <summary>
		/// Each color change restrokes the polyline through ChangeFilterColor.
		/// </summary>
		public static readonly DependencyProperty FilterColorProperty = DependencyProperty.Register("FilterColor", typeof(System.Windows.Media.Color), typeof(MiniXOverControl), new FrameworkPropertyMetadata(new PropertyChangedCallback(MiniXOverControl.ChangeFilterColor)));

		public static RoutedCommand CopyEQFilterBankCommand = new RoutedCommand("CopyEQFilterBankCommand", typeof(MiniXOverControl));
		public static RoutedCommand PasteEQFilterBankCommand = new RoutedCommand("PasteEQFilterBankCommand", typeof(MiniXOverControl));

		/// <summary>
		/// OnTimer does nothing while this is null; UpdateLeds, PasteXOver and copy read it without
		/// checking, so it must be assigned first.
		/// </summary>
		public DEVICE globaldevicedata;

		public int Channel
		{
			get { return (int)GetValue(ChannelProperty); }
			set { SetValue(ChannelProperty, value); }
		}

		public System.Windows.Media.Color FilterColor
		{
			get { return (System.Windows.Media.Color)GetValue(FilterColorProperty); }
			set { SetValue(FilterColorProperty, value); }
		}

		#endregion

		#region Fields

		/// <summary>
		/// Holds the last nonzero lParam handled by OnTimer; because it starts at 0 and 0 selects
		/// the plain redraw case, the first nonzero fingerprint always triggers a device read.
		/// </summary>
		int fingerprint;
		DSP.COEFF coeff;
		DSP.XOVERPIXELS pixels;

		#endregion

		#region Constructor

		public MiniXOverControl()
		{
			InitializeComponent();
			coeff = new DSP.COEFF();
		}

		#endregion

		#region Event Handler

		#region Resize

		private void diagram_SizeChanged(object sender, System.Windows.SizeChangedEventArgs e)
		{
			// Sizing must come before OnTimer, since the redraw indexes pixels and the point list
			// by the new width.
			InitializePolyLine((int)diagram.ActualWidth, (int)diagram.ActualHeight);
			OnTimer(0, 0);
		}

		private void diagram_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
			if ((bool)e.NewValue == true)
			{
				// A zero width means no layout has happened yet, so coeff and pixels have not been
				// sized by InitializePolyLine and the redraw is skipped.
				if (diagram.ActualWidth != 0)
				{
					OnTimer(0, 0);
				}
			}
		}

		private void UserControl_Loaded(object sender, RoutedEventArgs e)
		{
		}

		private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
		}

		#endregion

		#region Initialize & Update

		void InitializePolyLine(int w, int h)
		{
			coeff.InitializeCoeff(w);			// initilize resolution and calculate frequency table

			Point p = new Point();
			// Grows or trims the list to exactly w points: with 120 points and w = 100, indices
			// 119 down to 100 are removed from the end.
			if (psingle.Points.Count < w)
			{
				for (int i = psingle.Points.Count; i < w; i++)
				{
					p.X = i;
					psingle.Points.Add(p);
				}
			}
			else if (psingle.Points.Count > w)
			{
				for (int i = psingle.Points.Count - 1; i >= w; i--)
				{
					psingle.Points.RemoveAt(i);
				}
			}

			// pixels is created with the current width so its rows match the point count.
			pixels = new DSP.XOVERPIXELS(w);
		}

		void UpdatePolyLine(double w, double h)
		{
			// Y is the sum of both logM rows at column x times h/50; for h = 100 and values -3 and
			// -1, Y = 2·(-3) + 2·(-1) = -8.
			double scale = h / 50;
			Point p = new Point();
			// Truncating w matches the width InitializePolyLine used; keep both consistent.
			int iw = (int)w;
			for (int x = 0; x < iw; x++)
			{
				p.X = x;
				p.Y = 0;
				for (int i = 0; i < 2; i++)
				{
					p.Y += scale * pixels.logM[i][x];
				}
				// Assigning by index needs at least iw points, which InitializePolyLine guarantees
				// for the same truncated width.
				psingle.Points[x] = p;
			}
		}

		void UpdateLeds()
		{
			// Each indicator is gray when its feature is off (trim 0, inv 0, delay bypassed) and
			// green otherwise.
			if (globaldevicedata.xoverarray[Channel].xoverex.trim == 0)
			{
				trim.Background = (Brush)FindResource("minicontrolgray");
			}
			else
			{
				trim.Background = (Brush)FindResource("minicontrolgreen");
			}

			if (globaldevicedata.xoverarray[Channel].xoverex.inv == 0)
			{
				inv.Background = (Brush)FindResource("minicontrolgray");
			}
			else
			{
				inv.Background = (Brush)FindResource("minicontrolgreen");
			}

			if (globaldevicedata.xoverarray[Channel].xoverex.delay.bypass == true)
			{
				dly.Background = (Brush)FindResource("minicontrolgray");
			}
			else
			{
				dly.Background = (Brush)FindResource("minicontrolgreen");
			}

		}

		#endregion

		#region Timer

		public int OnTimer(int wParam, int lParam)
		{
			if (globaldevicedata == null)
			{
				return 0;
			}

			switch (lParam)
			{
				case 0:			// update GUI
					{
						// Recomputes from the cached settings without contacting the device.
						globaldevicedata.xoverarray[Channel].Parameter(coeff.samplerate, ref globaldevicedata.xoverarray[Channel].xoverex);
						pixels.CalculateXOver(ref coeff, ref globaldevicedata.xoverarray[Channel]);
						UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
						UpdateLeds();
					}
					break;
				default:			// PlotControl sees a change
					{
						// A repeated fingerprint means this change was already handled, so no read
						// is made.
						if (fingerprint == lParam)
						{
							break;
						}
						fingerprint = lParam;

						bool b = false;
						// Redraw happens only when the read returns 1; on failure the cached curve
						// stays, and since fingerprint is already stored the same lParam is not
						// retried.
						if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, DATATYPE.MXOVER, Channel, 0, ref globaldevicedata.xoverarray[Channel].xoverex) == 1)
						{
							globaldevicedata.xoverarray[Channel].Parameter(coeff.samplerate, ref globaldevicedata.xoverarray[Channel].xoverex);
							pixels.CalculateXOver(ref coeff, ref globaldevicedata.xoverarray[Channel]);
							b = true;
						}
						if (b == true)
						{
							UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
							UpdateLeds();
						}
					}
					break;
			}
			return 0;
		}

		#endregion

		#region Filter Color Handler

		public static void ChangeFilterColor(DependencyObject source, DependencyPropertyChangedEventArgs e)
		{
			((source as MiniXOverControl).psingle.Stroke) = new SolidColorBrush((Color)e.NewValue);
		}

		#endregion

		#region EQ Copy/Paste Commandhandler

		public void CopyEQFilterBankCommandPreviewCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
		}

		public void CopyEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			e.CanExecute = true;
		}

		public void CopyEQFilterBankCommandPreviewExecuted(object sender, ExecutedRoutedEventArgs e)
		{
		}

		public void CopyEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
		{
		}

		public void PasteEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			// Paste is enabled only while the clipboard holds data in the "XOVEREX" format.
			e.CanExecute = Clipboard.ContainsData("XOVEREX");
		}

		public void PasteEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
		{
			e.Handled = true;
		}

		/// <summary>
		/// Overwrites the cached settings, recomputes the parameters and curve, writes the settings
		/// to the device, then redraws.
		/// </summary>
		public void PasteXOver(ref DSP.XOVEREXPARAMETER xov)
		{
			globaldevicedata.xoverarray[Channel].xoverex = xov;
			globaldevicedata.xoverarray[Channel].Parameter(coeff.samplerate, ref globaldevicedata.xoverarray[Channel].xoverex);
			pixels.CalculateXOver(ref coeff, ref globaldevicedata.xoverarray[Channel]);
			DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.MXOVER, Channel, 0, ref globaldevicedata.xoverarray[Channel].xoverex);
			UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
			UpdateLeds();
		}

		private void pasteeqbank_Click(object sender, System.Windows.RoutedEventArgs e)
		{
			// Deserialize the data
			MemoryStream ms = (MemoryStream)System.Windows.Clipboard.GetData("XOVEREX");

			var eq = new DSP.XOVEREXPARAMETER();
			int size = Marshal.SizeOf(eq);

			byte[] bytearray = new byte[size];
			ms.Read(bytearray, 0, size);
			System.IntPtr b = Marshal.AllocHGlobal(size);
			Marshal.Copy(bytearray, 0, b, size);
			eq = (DSP.XOVEREXPARAMETER)Marshal.PtrToStructure(b, typeof(DSP.XOVEREXPARAMETER));
			Marshal.FreeHGlobal(b);

			PasteXOver(ref eq);
		}

		private void copyeqbank_Click(object sender, System.Windows.RoutedEventArgs e)
		{
			var exparameter = new DSP.XOVEREXPARAMETER();
			// The size is taken from the struct type, so it matches the byte count
			// pasteeqbank_Click reads back.
			int size = Marshal.SizeOf(exparameter);
			exparameter = globaldevicedata.xoverarray[Channel].xoverex;

			byte[] bytearray = new byte[size];
			MemoryStream ms = new MemoryStream(size);
			System.IntPtr b = Marshal.AllocHGlobal(size);
			// Marshalling to unmanaged memory and copying out gives the struct's raw layout as
			// bytes; the buffer is freed after the clipboard is set.
			Marshal.StructureToPtr(exparameter, b, true);
			Marshal.Copy(b, bytearray, 0, size);
			ms.Write(bytearray, 0, size);
			System.Windows.Clipboard.SetData("XOVEREX", ms);
			Marshal.FreeHGlobal(b);
		}

		#endregion

		#endregion
	}
}
