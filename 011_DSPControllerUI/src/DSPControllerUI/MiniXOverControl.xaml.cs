/*
 * Draws a small crossover response curve for one channel and lets the user copy or paste that
 * channel's XOVEREXPARAMETER through the clipboard. A size change resizes the psingle polyline to
 * one point per pixel and sizes the COEFF and XOVERPIXELS helpers. FilterUpdated then has
 * XOVERPIXELS compute the curve from the channel's entry in the shared DEVICE data, writes it into
 * the polyline and recolors the trim, inv and dly indicators. Paste writes new parameters into
 * that shared entry, recomputes the curve and sends them to the device through fnPtrCommand. Copy
 * and paste move the record as its raw 36-byte marshaled form under the clipboard format
 * "XOVEREX".
 */
using System;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

using System.Windows.Interop;
using DSP;
using System.Runtime.InteropServices;

namespace DSPControllerUI
{
	/// <summary>
	/// Interaction logic for MiniXOverControl.xaml
	/// </summary>
	public partial class MiniXOverControl : UserControl
	{

		public MiniXOverControl()
		{
			this.InitializeComponent();
			// coeff must exist before the first size change, because InitializePolyLine calls
			// InitializeCoeff on it. pixels, by contrast, is only created there.
			this.coeff = new COEFF();
		}
		//point to device data in main window
		//shared to all filter controls on tab
		public DEVICE globaldevicedata;
		#region Command Initialization
		/// <summary>
		/// Registered without a default, so Channel is 0 until set. It indexes
		/// globaldevicedata.xoverarray and is the channel number sent to the device.
		/// </summary>
		public static readonly DependencyProperty ChannelProperty =
			DependencyProperty.Register("Channel", typeof(System.Int32), typeof(MiniXOverControl), new FrameworkPropertyMetadata());
		/// <summary>
		/// Changing FilterColor runs ChangeFilterColor, which repaints the curve's stroke.
		/// </summary>
		public static readonly DependencyProperty FilterColorProperty =
			DependencyProperty.Register("FilterColor", typeof(Color), typeof(MiniXOverControl), new FrameworkPropertyMetadata(ChangeFilterColor));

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
		/// <summary>
		/// Static callback: source is the control whose FilterColor changed, and the new Color
		/// becomes a fresh SolidColorBrush for psingle.
		/// </summary>
		public static void ChangeFilterColor(DependencyObject source, DependencyPropertyChangedEventArgs e)
		{
			MiniXOverControl ctrl = source as MiniXOverControl;
			ctrl.psingle.Stroke = new SolidColorBrush((Color)e.NewValue);
		}
		#endregion

		#region INITIALIZATION AND UPDATE POLYLINE

		/// <summary>
		/// The crossover record is passed by ref, so the marshaler hands native code a pointer to
		/// its 36-byte packed form. h receives globaldevicedata.hdev.
		/// </summary>
		[DllImport("TGXDSPUI")]
		static extern int fnPtrCommand(long h, CMD cmd, Int32 c, Int32 idx, ref XOVEREXPARAMETER ptr);

		[DllImport("TGXDSPUI")]
		static extern int fnIntCommand(long h, CMD cmd, Int32 c, Int32 idx, float val);

		[DllImport("TGXDSPUI")]
		static extern int fnFloatCommand(long h, CMD cmd, Int32 c, Int32 idx, Int32 val);

		private void UserControl_Loaded(object sender, RoutedEventArgs e)
		{
		}
		private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
			// Only the change to visible redraws, and only once the diagram has a width. Becoming
			// hidden leaves the curve as it is.
			bool bchange = (bool)e.NewValue;
			if (bchange == true && diagram.ActualWidth > 0)
			{
				FilterUpdated();
			}
		}
		private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
		{
			// Resizing comes first so the polyline, coefficients and pixel buffers all match the
			// new width before FilterUpdated fills them.
			InitializePolyLine((int)diagram.ActualWidth, (int)diagram.ActualHeight);
			FilterUpdated();
		}
		private int fingerprint;
		private COEFF coeff;
		/// <summary>
		/// Created on the first InitializePolyLine call and reused afterwards. FilterUpdated and
		/// PasteXOver use it without creating it, and FilterUpdated's width check returns before
		/// that use while the diagram has no width.
		/// </summary>
		private XOVERPIXELS pixels;

		/// <summary>
		/// initialize polyline points into the chart with the size of the chart i.e RenderSize
		/// </summary>
		private void InitializePolyLine(int w, int h)
		{
			coeff.InitializeCoeff(w);
			Point p = new Point();
			// Grows or trims the point list to exactly w points, each with X equal to its index.
			// For example, going from 300 to 250 points removes indices 299 down to 250 from the
			// end, so the remaining points keep their positions.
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
			if (pixels == null)
			{ 
				pixels = new XOVERPIXELS(w); 
			}
			// Runs on every call, so the pixel buffers follow the current width even when pixels
			// already existed.
			pixels.InitializePixels(w);
	}
	/// <summary>
	/// Dimension calculation and assignment of filter points in the graph to polylines
	/// </summary>
		private void UpdatePolyLine(double w, double h)
		{
			// Each column's Y is h/50 times the sum of the two logM rows at that column. For
			// example, h = 200 gives yscale 4, and values -3 and -2 give Y = -20.
			double yscale = h / 50;
			Point yval = new Point();
			// Width is truncated to whole pixels, so it matches the point count set from the
			// truncated width and the indexer stays within the end.
			int nrofpoints = (int)w;
			for (int x = 0; x < nrofpoints; x++)
			{
				yval.X = x;
				yval.Y = 0;
				for(int j = 0; j < 2; j++)
				{
					yval.Y += yscale * pixels.logM[j][x];
				}
				psingle.Points[x] = yval;
			}
		}

		private void UpdateLeds()
		{
			// Each indicator turns green when its stage is active (trim nonzero, inv nonzero, or
			// delay not bypassed) and gray otherwise. FindResource throws if a brush key is
			// missing.
			if (globaldevicedata.xoverarray[Channel].xoverex.trim == 0.0f)
				trim.Background = (Brush)FindResource("minicontrolgray");
			else
				trim.Background = (Brush)FindResource("minicontrolgreen");
			if (globaldevicedata.xoverarray[Channel].xoverex.inv ==0)
				inv.Background =(Brush)FindResource("minicontrolgray");
			else
	  			inv.Background = (Brush)FindResource("minicontrolgreen");
			if (globaldevicedata.xoverarray[Channel].xoverex.delay.bypass)
				dly.Background = (Brush)FindResource("minicontrolgray");
			else
				dly.Background = (Brush)FindResource("minicontrolgreen");

		}
		public void FilterUpdated()
		{
			// Returns without drawing until the diagram has a width and the shared device data has
			// been set.
			if (diagram.ActualWidth <= 0 || globaldevicedata==null)
			{
				return;
			}
			// Passing the array element by ref lets CalculateXOver work on the shared entry itself
			// rather than a copy. The curve must be computed before UpdatePolyLine reads
			// pixels.logM.
			pixels.CalculateXOver(ref coeff, ref globaldevicedata.xoverarray[Channel]);
			UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
			UpdateLeds();
		}
		#endregion



		#region Diagram Copy Implementation
		/// <summary>
		/// To Support Copy and paste of the diagram with its filter settings across the tab
		/// </summary>
		public static RoutedCommand CopyEQFilterBankCommand = new RoutedCommand("CopyEQFilterBankCommand", typeof(MiniXOverControl));
		public static RoutedCommand PasteEQFilterBankCommand = new RoutedCommand("PasteEQFilterBankCommand", typeof(MiniXOverControl));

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
			// Paste is offered only when the clipboard holds data in the "XOVEREX" format that
			// copyeqbank_Click writes.
			e.CanExecute = Clipboard.ContainsData("XOVEREX");
		}

		public void PasteEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
		{
			e.Handled = true;
		}

		public void PasteXOver(ref XOVEREXPARAMETER xov)
		{
			// The shared entry is overwritten first, so Parameter, CalculateXOver and the device
			// command all work on the pasted values. Parameter gets coeff.samplerate and the
			// entry's own xoverex by ref.
			globaldevicedata.xoverarray[Channel].xoverex = xov;
			globaldevicedata.xoverarray[Channel].Parameter(coeff.samplerate ,ref globaldevicedata.xoverarray[Channel].xoverex);
			pixels.CalculateXOver(ref coeff, ref globaldevicedata.xoverarray[Channel]);
			// Sends the updated record to the device for this channel with index 0. The return
			// value is not checked.
			fnPtrCommand(globaldevicedata.hdev, CMD.XOVEREX, Channel, 0, ref globaldevicedata.xoverarray[Channel].xoverex);
	        UpdatePolyLine(diagram.ActualWidth, diagram.ActualHeight);
			UpdateLeds();
		}
		private void pasteeqbank_Click(object sender, RoutedEventArgs e)
		{
			XOVEREXPARAMETER xov = new XOVEREXPARAMETER();
			MemoryStream ms = (MemoryStream)Clipboard.GetData("XOVEREX");
			// Marshal.SizeOf gives 36 bytes, the same count copyeqbank_Click writes, so those
			// bytes can be turned back into the struct through an unmanaged buffer.
			int sizeofxov = Marshal.SizeOf(xov);
			byte[] data = new byte[sizeofxov];

			ms.Read(data, 0, sizeofxov);
			IntPtr ptr = Marshal.AllocHGlobal(sizeofxov);
			Marshal.Copy(data, 0, ptr, sizeofxov);
			xov = (XOVEREXPARAMETER)Marshal.PtrToStructure(ptr, typeof(XOVEREXPARAMETER));
			// The unmanaged buffer is freed once PtrToStructure has copied its contents into xov.
			Marshal.FreeHGlobal(ptr);
			PasteXOver(ref xov);
		}
		private void copyeqbank_Click(object sender, RoutedEventArgs e)
		{
			XOVEREXPARAMETER xov = new XOVEREXPARAMETER();
			int sizeofxov = Marshal.SizeOf(xov);
			// The record is copied out of the shared entry, marshaled into unmanaged memory,
			// copied to a byte array and wrapped in a MemoryStream, which pasteeqbank_Click reads
			// back.
			xov = globaldevicedata.xoverarray[Channel].xoverex;
			byte[] bytefield = new byte[sizeofxov];
			MemoryStream memorystrem = new MemoryStream(sizeofxov);
			IntPtr ptr = Marshal.AllocHGlobal(sizeofxov);
			Marshal.StructureToPtr(xov, ptr, true);
			Marshal.Copy(ptr, bytefield, 0, sizeofxov);
			Marshal.FreeHGlobal(ptr);
			memorystrem.Write(bytefield, 0, sizeofxov);
			Clipboard.SetData("XOVEREX", memorystrem);
		}
		#endregion

	}
}
