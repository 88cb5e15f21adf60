/*
 * A WPF control that shows one channel's dynamics. It draws the limiter curve as a three-point
 * polyline whose knee comes from threshold minus amplifier gain. Two labels are coloured by the
 * limiter and thermal limiter bypass flags. Copy and paste move the whole MDYNAMICS record through
 * the clipboard format "MDYNAMICS". A paste stores the record in the device's dynamicsarray and
 * sends its limiter, sidechain limiter and thermal limiter parts in three native calls. The
 * refresh methods return early while globaldevicedata is null.
 */
using System;
using System.Runtime.InteropServices;

using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for MiniDynamicsControl.xaml
    /// </summary>
    public partial class MiniDynamicsControl : UserControl
	{
		public DEVICE globaldevicedata = null;
		int fingerprint = 0;

		public static readonly DependencyProperty ChannelProperty =
			DependencyProperty.Register("Channel", typeof(int), typeof(MiniDynamicsControl),
			new FrameworkPropertyMetadata());
		public static readonly DependencyProperty FilterColorProperty =
			DependencyProperty.Register("FilterColor", typeof(Color), typeof(MiniDynamicsControl),
			new FrameworkPropertyMetadata(new PropertyChangedCallback(ChangeFilterColor)));

		public static RoutedCommand CopyDynamicsCommand =
			new RoutedCommand("CopyDynamicsCommand", typeof(MiniDynamicsControl));
		public static RoutedCommand PasteDynamicsCommand =
			new RoutedCommand("PasteDynamicsCommand", typeof(MiniDynamicsControl));

		/// <summary>
		/// One native entry point with three overloads, one for each sub-record type; PasteDynamics
		/// uses all three.
		/// </summary>
		[DllImport("TGXDSPUI")]
		static extern int fnPtrCommand(long h, CMD cmd, int c, int idx,
			ref DSP.MLIMITER ptr);

		[DllImport("TGXDSPUI")]
		static extern int fnPtrCommand(long h, CMD cmd, int c, int idx,
			ref DSP.MLIMITEREQ ptr);

		[DllImport("TGXDSPUI")]
		static extern int fnPtrCommand(long h, CMD cmd, int c, int idx,
			ref DSP.MTHERMOLIMITER ptr);
 
		public MiniDynamicsControl()
		{
			InitializeComponent();
			// Adds three points so that indexes 1 and 2 exist before SizeChanged writes them.
			// Point 0 stays at (1,1).
			Point p2 = new Point(1.0, 1.0);
			psingle.Points.Add(p2);
			psingle.Points.Add(p2);
			psingle.Points.Add(p2);
		}

		private void UserControl_Loaded(object sender, RoutedEventArgs e)
		{
			UpdateLeds();
			SetDynamics();
		}

		private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
			if ((Boolean)e.NewValue == true && diagram.ActualWidth > 0.0)
			{
				SetDynamics();
			}
		}

		private void InitializePolyline(int w, int h)
		{
			// Places the end point one pixel inside the bottom-right corner; UpdatePolyLine later
			// overwrites its Y.
			Point p3 = new Point(w-1, h-1);
			psingle.Points[2] = p3;
		}
		private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
		{
			// Rounds to the nearest pixel, so 99.6 becomes 100.
			int w = (int)(diagram.ActualWidth+0.5);
			int h = (int)(diagram.ActualHeight+0.5);

			InitializePolyline(w, h);
			UpdatePolyLine(w, h);
			
		}
		private void UpdatePolyLine(double w, double h)
		{
			if (globaldevicedata == null)
				return;
			// Example: threshold -5 and gain 0 with w=200 give (-5+19)/40*200 = 70. The result is
			// clamped to [1, w-1].
			double px = (globaldevicedata.dynamicsarray[Channel].limiter.threshold
				- globaldevicedata.amplifiergain[Channel] + 19.0f)/40.0f*w;
			if (px < 1)
				px = 1;
			else if (px > w-1)
				px = w-1;
            // Uses the same fraction of the height, so before clamping the knee lies on the
            // diagonal from the top-left corner.
            double py = (globaldevicedata.dynamicsarray[Channel].limiter.threshold
				- globaldevicedata.amplifiergain[Channel] + 19.0f)/40.0f*h;
			if (py < 1)
				py = 1;
			else if (py > h-1)
				py = h-1;

			// Sets the end point to (w-1, py) and the knee to (px, py), so the line runs flat from
			// the knee to the right edge.
			Point outp = psingle.Points[2];
			outp.Y = py;
			psingle.Points[2] = outp;
			outp.X = px;
			psingle.Points[1] = outp;
		}
		private void UpdateLeds()
		{
			if (globaldevicedata != null)
			{
				if (globaldevicedata.dynamicsarray[Channel].limiter.bypass)
				{
					lim.Background = (System.Windows.Media.Brush)FindResource("minicontrolgray");
				}
				else
				{
					lim.Background = (System.Windows.Media.Brush)FindResource("minicontrolgreen");
				}
				// This bypass is compared with 0, while the limiter's is a boolean; prot is green
				// only when it equals 0.
				if (globaldevicedata.dynamicsarray[Channel].thermolimiter.bypass == 0)
				{
					prot.Background = (System.Windows.Media.Brush)FindResource("minicontrolgreen");
				}
				else
				{
					prot.Background = (System.Windows.Media.Brush)FindResource("minicontrolgray");
				}
			}
		}
		public void SetThermoLimiter()
		{
			if (globaldevicedata != null)
			{
				double w = diagram.ActualWidth;
			}
		}
		public void SetDynamics()
		{
			if (globaldevicedata != null && diagram.ActualWidth > 0)
			{
				UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
				UpdateLeds();
			}
		}
		/// <summary>
		/// Stores the gain for Channel and redraws the curve.
		/// </summary>
		public void SetAmpGain(float value)
		{
			globaldevicedata.devicesetting.amp_gain[Channel] = value;
			UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
		}
		public int Channel
		{
			get { return (int)GetValue(ChannelProperty); }
			set { SetValue(ChannelProperty, value); }
		}
		public Color FilterColor
		{
			get { return (Color)GetValue(FilterColorProperty); }
			set { SetValue(FilterColorProperty, value); }
		}
		public static void ChangeFilterColor(DependencyObject source, DependencyPropertyChangedEventArgs e)
		{
			(source as MiniDynamicsControl).psingle.Stroke = new SolidColorBrush((Color)e.NewValue);
		}
		public void CopyDynamicsCommandPreviewCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{

		}
		public void CopyDynamicsCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			e.CanExecute = true;
		}
		public void CopyDynamicsCommandPreviewExecuted(object sender, ExecutedRoutedEventArgs e)
		{
		}
		public void CopyDynamicsCommandExecuted(object sender, ExecutedRoutedEventArgs e)
		{
		}
		public void PasteDynamicsCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			// The format name is fixed, so any instance can paste what another instance copied.
			e.CanExecute = Clipboard.ContainsData("MDYNAMICS");
		}
		public void PasteDynamicsCommandExecuted(object sender, ExecutedRoutedEventArgs e)
		{
			e.Handled = true;
		}
		public void PasteDynamics(ref DSP.MDYNAMICS dyn)
		{
			// The record is stored first so that each ref below points into the stored array
			// element; all three calls use index 0.
			globaldevicedata.dynamicsarray[Channel] = dyn;
			fnPtrCommand(globaldevicedata.hdev, CMD.LIMITER, Channel, 0,
				ref globaldevicedata.dynamicsarray[Channel].limiter);
			fnPtrCommand(globaldevicedata.hdev, CMD.SIDECHAIN_LIMITER, Channel, 0,
				ref globaldevicedata.dynamicsarray[Channel].limitereq);
			fnPtrCommand(globaldevicedata.hdev, CMD.SPEAKERPROTECTION, Channel, 0,
				ref globaldevicedata.dynamicsarray[Channel].thermolimiter);
			UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
			UpdateLeds();

		}
		private void pastedynamics_Click(object sender, RoutedEventArgs e)
		{
			// Reads up to Marshal.SizeOf bytes, rebuilds the record through an unmanaged block and
			// frees the block before pasting.
			MemoryStream clipstr = (MemoryStream)Clipboard.GetData("MDYNAMICS");
			DSP.MDYNAMICS clipmdly = new DSP.MDYNAMICS();
			int clipsize = Marshal.SizeOf(clipmdly);
			byte[] buffer = new byte[clipsize];

			clipstr.Read(buffer, 0, buffer.Length);

			IntPtr mptr2 = Marshal.AllocHGlobal(clipsize);
			Marshal.Copy(buffer, 0, mptr2, clipsize);
			clipmdly = (DSP.MDYNAMICS)Marshal.PtrToStructure(mptr2, typeof(DSP.MDYNAMICS));
			Marshal.FreeHGlobal(mptr2);

			PasteDynamics(ref clipmdly);

		}

		private void copydynamics_Click(object sender, RoutedEventArgs e)
		{
			DSP.MDYNAMICS mdly = new DSP.MDYNAMICS();
			int size = Marshal.SizeOf(mdly);

			// The current channel's record is marshalled to bytes and put on the clipboard as a
			// stream.
			mdly = globaldevicedata.dynamicsarray[Channel];

			byte[] buff = new byte[size];
			MemoryStream ms = new MemoryStream(size);

			IntPtr mptr = Marshal.AllocHGlobal(size);
			Marshal.StructureToPtr(mdly, mptr, true);
			Marshal.Copy(mptr, buff, 0, size);
			Marshal.FreeHGlobal(mptr);
			ms.Write(buff, 0, size);
			Clipboard.SetData("MDYNAMICS", ms);

		}

	}
}
