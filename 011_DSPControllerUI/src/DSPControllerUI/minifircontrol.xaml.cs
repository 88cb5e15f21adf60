/*
 * Draws a small magnitude curve for one channel's FIR filter and lets the user copy and paste that
 * filter's parameters through the clipboard. Resizing or showing the control calls FilterUpdated.
 * FilterUpdated asks the native library for per-pixel magnitude and phase, loads them into the
 * pixels buffers, scales them into the polyline and sets the LED colour. The shared state is
 * globaldevicedata, which the host supplies, and pixels, which is sized from the diagram width.
 * Copy writes the channel's MFIRPARAMETER as raw marshalled bytes under a custom clipboard format,
 * and paste reads those bytes back, sends them toward the device and redraws.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Input;
using System.IO;


using DSP;

namespace DSPControllerUI
{
	/// <summary>
	/// Interaction logic for MiniFirControl.xaml
	/// </summary>
	public partial class MiniFirControl : UserControl
	{
		/// <summary>
		/// Channel indexes the per-channel arrays in globaldevicedata (firbypass, firparameter,
		/// firID) and is passed to every native call.
		/// </summary>
		public static readonly DependencyProperty ChannelProperty = DependencyProperty.Register("Channel", typeof(int), typeof(MiniFirControl), new FrameworkPropertyMetadata());
		/// <summary>
		/// Each change builds a new stroke brush for the curve through ChangeFilterColor.
		/// </summary>
		public static readonly DependencyProperty FilterColorProperty = DependencyProperty.Register("FilterColor", typeof(Color), typeof(MiniFirControl), new FrameworkPropertyMetadata(ChangeFilterColor));

		public static RoutedCommand CopyFirFilterCommand = new RoutedCommand("CopyFirFilterCommand", typeof(MiniFirControl));
		public static RoutedCommand PasteFirFilterCommand = new RoutedCommand("PasteFirFilterCommand", typeof(MiniFirControl));

		/// <summary>
		/// The host must assign this; drawing returns early while it is null.
		/// </summary>
		public DEVICE globaldevicedata = null;

		private int fingerprint = 0;
		/// <summary>
		/// Created on the first diagram size change; its Count sets how many points are requested
		/// from the native library.
		/// </summary>
		MISCPIXELS pixels = null;

		[DllImport("TGXDSPUI", EntryPoint = "GetFirPoints", SetLastError = false)]
		static extern int GetFirPoints(long h, int chan, ref MFIRPARAMETER fir, int points, double[] l, double[] ph, double[] ll, double[] r);
		[DllImport("TGXDSPUI", EntryPoint = "CopyPasteFir", SetLastError = false)]
		static extern int CopyPasteFir(long h, int chan, ref MFIRPARAMETER firheader, int copy, int points, double[] l, double[] ph, double[] ll, double[] r);

		public MiniFirControl()
		{
			this.InitializeComponent();
		}
		private void UserControl_Loaded(object sender, EventArgs e)
		{
		}

		private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
			// Redraws only when the control becomes visible after layout has given the diagram a
			// width; before that there are no pixel buffers to fill.
			if((bool)e.NewValue == true && diagram.ActualWidth > 0)
			{
				FilterUpdated(this.Channel);
			}
		}
		private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
		{
			// Width is rounded to whole pixels, e.g. 199.6 becomes 200, giving one curve point per
			// horizontal pixel.
			this.InitializePolyLine((int)(diagram.ActualWidth + 0.5));
			this.FilterUpdated(this.Channel);
		}
		private void InitializePolyLine(int w)
		{
			if(pixels == null)
			{
				pixels = new MISCPIXELS(w);
				InitializePolyLine(w);
			}
			else
			{
				pixels.InitializePixels(w);
			}
			int i;
			for(i = 0; i < w; i++)
			{
				pixels.logM[i] = 0;
				pixels.degPh[i] = 0;
			}
			Point point;
			point = new Point();
			// Growing appends points at X = j and shrinking removes from the end, so every
			// remaining point keeps X equal to its index.
			if(psingle.Points.Count < w)
			{
				for(int j = psingle.Points.Count; j < w; j++)
				{
					point.X = j;
					psingle.Points.Add(point);
				}
				return;
			}
			if(psingle.Points.Count > w)
			{
				for(int j = psingle.Points.Count - 1; j >= w; j--)
				{
					psingle.Points.RemoveAt(j);
				}
			};
		}

		private void UpdatePolyLine(double w, double h)
		{
			if(globaldevicedata == null)
			{
				return;
			}
			// logM is scaled by h/50: with h = 100, q = 2, so a value of -6 becomes Y = -12.
			double q = h / 50;
			Point point;
			point = new Point();
			for(int j = 0; j < psingle.Points.Count; j++)
			{
				point.X = j; ;
				// A bypassed channel is drawn flat at Y = 0 whatever the buffers hold.
				if(globaldevicedata.firbypass[this.Channel] == 1)
				{
					point.Y = 0;
				}
				else
				{
					point.Y = q * pixels.logM[j];
				}
				psingle.Points[j] = point;
			}
		}

		/// <summary>
		/// Requests Count points for the channel's current parameters and keeps only magnitude (x)
		/// and phase (ph). It returns true only when the native call returns nonzero, and on false
		/// the buffers keep their previous values. A missing DLL is ignored silently, and other
		/// exceptions are traced.
		/// </summary>
		private bool GetFirPoints()
		{
			if(globaldevicedata == null || globaldevicedata.hdev == 0)
			{
				return false;
			}
			double[] x = new double[pixels.Count];
			double[] ph = new double[pixels.Count];
			double[] u = new double[pixels.Count];
			double[] v = new double[pixels.Count];
			try
			{
				if(GetFirPoints(globaldevicedata.hdev, this.Channel, ref globaldevicedata.firparameter[this.Channel], pixels.Count, x, ph, u, v) != 0)
				{
					for(int i = 0; i < pixels.logM.Count; i++)
					{
						pixels.logM[i] = x[i];
						pixels.degPh[i] = ph[i];
					}
					return true;
				}
			}
			catch(System.DllNotFoundException)
			{
			}
			catch(System.Exception ex)
			{
				System.Diagnostics.Trace.TraceError("GetFirPoints failed for channel {0}: {1}", this.Channel, ex);
			}
			x = null;
			ph = null;
			u = null;
			v = null;
			return false;
		}
		private void UpdateLeds()
		{
			// Gray when bypassed, green otherwise; this reads globaldevicedata without a null
			// check, which FilterUpdated performs first.
			if(globaldevicedata.firbypass[this.Channel] == 1)
			{
				this.fir.Background = (Brush)this.FindResource("minicontrolgray");
			}
			else
			{
				this.fir.Background = (Brush)this.FindResource("minicontrolgreen");
			}
		}
		public void FilterUpdated(int c)
		{
			if(globaldevicedata == null)
			{
				return;
			}
			if(diagram.ActualWidth <= 0)
			{
				return;
			}
			// Points must be fetched before the polyline is rebuilt from them.
			this.GetFirPoints();
			this.UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
			UpdateLeds();
		}
		public int Channel
		{
			get
			{
				return (int)GetValue(ChannelProperty);
			}
			set
			{
				SetValue(ChannelProperty, value);
			}
		}

		public System.Windows.Media.Color FilterColor
		{
			get
			{
				return (System.Windows.Media.Color)GetValue(FilterColorProperty);
			}
			set
			{
				SetValue(FilterColorProperty, value);
			}
		}

		public static void ChangeFilterColor(DependencyObject source, DependencyPropertyChangedEventArgs e)
		{
			MiniFirControl control = source as MiniFirControl;
			// Static callback; the brush is rebuilt from the new colour on every change.
			SolidColorBrush brush = new SolidColorBrush((Color)e.NewValue);
			control.psingle.Stroke = brush;
		}

		public void CopyFirFilterCommandPreviewCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			e.CanExecute = true;
		}

		public void CopyFirFilterCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			// Enabled only while the clipboard holds data in the "TGXFIR" format written by
			// copyfir_Click.
			e.CanExecute = System.Windows.Clipboard.ContainsData("TGXFIR");
		}

		public void CopyFirFilterCommandPreviewExecuted(object sender, ExecutedRoutedEventArgs e)
		{
		}

		public void CopyFirFilterCommandExecuted(object sender, ExecutedRoutedEventArgs e)
		{
		}

		public void PasteFirFilterCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			e.CanExecute = System.Windows.Clipboard.ContainsData("TGXFIR");
		}

		public void PasteFirFilterCommandExecuted(object sender, ExecutedRoutedEventArgs e)
		{
			e.Handled = true;
		}

		public void PasteFir(ref MFIRPARAMETER firparameter)
		{
			// Fills the device request record as a FIR write for this channel's ID, then marshals
			// the parameters into its lParam buffer; passing true releases what that buffer held
			// before.
			globaldevicedata.mr.request = REQUESTTYPE.WRITE;
			globaldevicedata.mr.type = MDATATYPE.TYPE_FIR;
			globaldevicedata.mr.idc = globaldevicedata.firID[this.Channel];
			int lParam_Len = Marshal.SizeOf(firparameter);
			Marshal.StructureToPtr(firparameter, globaldevicedata.mr.lParam, true);
			int points = pixels.Count;
			double[] amp_db = new double[points];
			double[] phase_deg = new double[points];
			double[] amp_lin = new double[points];
			double[] gdel_ns = new double[points];
			for(int i = 0; i < points; i++)
			{
				amp_lin[i] = 1;
			}
			// Passing copy = 0 has the native side compute the curve for the new parameters;
			// amp_lin starts at 1 for every point.
			CopyPasteFir(globaldevicedata.hdev, this.Channel, ref firparameter, 0, points, amp_db, phase_deg, amp_lin, gdel_ns);
			for(int i = 0; i < points; i++)
			{
				pixels.logM[i] = amp_db[i];
				pixels.degPh[i] = phase_deg[i];
			};
			// Stored before GetFirPoints so the refetch uses the pasted parameters.
			globaldevicedata.firparameter[this.Channel] = firparameter;
			this.GetFirPoints();
			this.UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
		}
		private void pastefir_Click(object sender, RoutedEventArgs e)
		{
			// Reads Marshal.SizeOf bytes from the stream, copies them to unmanaged memory and
			// unmarshals the parameters, reversing copyfir_Click.
			MemoryStream ms = Clipboard.GetData("TGXFIR") as MemoryStream;
			if(ms == null)
			{
				return;
			}
			MFIRPARAMETER fp = new MFIRPARAMETER();
			int c = Marshal.SizeOf(fp);
			byte[] b = new Byte[c];
			ms.Read(b, 0, c);
			IntPtr i = Marshal.AllocHGlobal(c);
			Marshal.Copy(b, 0, i, c);
			fp = (MFIRPARAMETER)Marshal.PtrToStructure(i, typeof(MFIRPARAMETER));
			Marshal.FreeHGlobal(i);
			this.PasteFir(ref fp);
		}

		private void copyfir_Click(object sender, RoutedEventArgs e)
		{
			MFIRPARAMETER fp = new MFIRPARAMETER();
			int c = Marshal.SizeOf(fp);
			// The struct goes to the clipboard as exactly Marshal.SizeOf raw bytes, the count
			// pastefir_Click reads back.
			fp = globaldevicedata.firparameter[this.Channel];

			byte[] b = new Byte[c];
			System.IO.MemoryStream ms = new MemoryStream(c);
			IntPtr p = Marshal.AllocHGlobal(c);
			Marshal.StructureToPtr(fp, p, true);
			Marshal.Copy(p, b, 0, c);
			Marshal.FreeHGlobal(p);
			ms.Write(b, 0, c);
			Clipboard.SetData("TGXFIR", ms);

		}
	}
}
