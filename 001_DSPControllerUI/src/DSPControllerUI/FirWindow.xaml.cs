/*
 * Edits the FIR filter of one DSP output channel and keeps a shared Bode plot in step with it.
 * Handlers raised by the channel's FirControl follow one pattern: they write the new value into
 * the shared globaldevicedata, send it to the device through a native call using the hdev handle,
 * then recompute and redraw that channel's curve on bodeplot. Copy and paste move a channel's
 * whole MFIRPARAMETER struct through the clipboard as raw marshalled bytes under the format name
 * "FIR". bodeplot and globaldevicedata are public fields set from outside, and they must be
 * assigned before any handler or the Channel setter runs.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Input;

namespace DSPControllerUI
{
	/// <summary>
	/// Interaction logic for FirWindow.xaml
	/// </summary>
	public partial class FirWindow : UserControl
	{
		static public RoutedCommand CopyFirFilterCommand = new RoutedCommand("CopyFirFilterCommand", typeof(FirWindow));
		static public RoutedCommand PasteFirFilterCommand = new RoutedCommand("PasteFirFilterCommand", typeof(FirWindow));

		/// <summary>
		/// Device state shared with the rest of the program: hdev is the handle passed to every
		/// native call, and the per-channel arrays are indexed by the channel number read from a
		/// control's Tag.
		/// </summary>
		public DEVICE globaldevicedata;
		/// <summary>
		/// Holds the FIR headers copied in Window_IsVisibleChanged, one entry per channel.
		/// </summary>
		DSP.FIRHEADER[] firheader = new DSP.FIRHEADER[1];
		private int fingerprint = 0;
		public Bodeplot bodeplot;
		private int channel;
		/// <summary>
		/// These arrays have one element each, so every Tag used as an index into them must parse
		/// to 0.
		/// </summary>
		public RadioButton [] outp = new RadioButton[1];
		FirControl [] fircontrols = new FirControl[1];
		public FirWindow()
		{
			this.InitializeComponent();
			// Maps channel index 0 to the control declared in XAML, so that handlers can find the
			// control from its Tag value.
			fircontrols[0] = fircontrol1;
			outp[0] = out1;
		}
		private void UserControl_Loaded(object sender, RoutedEventArgs e)
		{
			// The style is looked up with FindResource when the control loads, not in the
			// constructor.
			fircontrols[0].channellabel.Style = (Style)this.FindResource("GreenLabelStyle");
		}
		/// <summary>
		/// Native entry points. h is globaldevicedata.hdev, and the native code fills each double
		/// array with `points` samples.
		/// </summary>
		[DllImport("RCM28DSPUI")]
		private static extern int GetFirPoints(long h, int chan, ref DSP.MFIRPARAMETER firheader, int points, double[] l, double[] ph, double[] ll, double[] r);
		[DllImport("RCM28DSPUI")]
		private static extern int fnIntCommand(long h, CMD cmd, int c, int idx, int val);
		[DllImport("RCM28DSPUI")]
		private static extern int fnFloatCommand(long h, CMD cmd, int c, int idx, float val);
		[DllImport("RCM28DSPUI")]
		private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref DSP.FIRHEADER ptr);
		[DllImport("RCM28DSPUI")]
		private static extern int ExportFir(long h, int chan);
		[DllImport("RCM28DSPUI")]
		private static extern int ClearFir(long h, int chan, ref DSP.FIRHEADER firheader, int points, double[] log, double[] ph, double[] lin, double[] r);
		[DllImport("RCM28DSPUI")]
		private static extern int LoadFirFile(long h, int chan, ref DSP.FIRHEADER firheader, int points, double[] log, double[] ph, double[] lin, double[] r);
		[DllImport("RCM28DSPUI")]
		private static extern int CopyPasteFir(long h, int chan, ref DSP.MFIRPARAMETER fir, int copy, int points, double[] log, double[] ph, double[] lin, double[] r);
		/// <summary>
		/// Copies bytes, starting at position, into an unmanaged buffer and marshals them into a
		/// struct of anyType. It returns null when fewer than Marshal.SizeOf bytes remain. For
		/// example, a 40-byte struct read at position 10 of a 48-byte array leaves 38 bytes, so the
		/// result is null.
		/// </summary>
		public static object RawDeserialize(byte[] rawData, int position, Type anyType)
		{
			int rawsize = Marshal.SizeOf(anyType);
			if (rawsize > rawData.Length - position)
				return null;
			IntPtr buffer = Marshal.AllocHGlobal(rawsize);
			Marshal.Copy(rawData, position, buffer, rawsize);
			object retobj = Marshal.PtrToStructure(buffer, anyType);
			Marshal.FreeHGlobal(buffer);
			return retobj;
		}
		private void includespeaker_Click(object sender, RoutedEventArgs e)
		{
			bodeplot.ShowSpeaker = includespeakerbtn.IsChecked.Value;
		}

		private void includedelay_Click(object sender, RoutedEventArgs e)
		{
			bodeplot.ShowDelay = includedelaybtn.IsChecked.Value;
		}

		private void result_Click(object sender, RoutedEventArgs e)
		{
			bodeplot.ShowResult = resultbtn.IsChecked.Value;	
		}

		private void sum_Click(object sender, RoutedEventArgs e)
		{
			bodeplot.ShowSum = sumbtn.IsChecked.Value;		
		}
		public void FilterUpdated(int c)
		{
			// Uses the plot width in pixels as the number of points and passes the bypass flag,
			// then feeds the FIR data into CalculateFilter0. Nothing is sent to the device here;
			// only the plot and the control are refreshed from globaldevicedata.
			bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, c,globaldevicedata.firbypass[c] != 0);
			bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, c);
			fircontrols[c].SetMute(Convert.ToBoolean(globaldevicedata.mute[c]));
			fircontrols[c].SetTrim(globaldevicedata.xoverarray[c].xoverex.trim);
			fircontrols[c].SetParameter(ref globaldevicedata.firparameter[c].header);
			fircontrols[c].SetBypass(Convert.ToBoolean(globaldevicedata.firbypass[c]));
		}

		/// <summary>
		/// Callback from the Bode plot. HIGHLIGHT tints the channel's info label with its plot
		/// colour when b is true and clears the tint when b is false. FREQGAIN takes the header
		/// already stored in globaldevicedata as current. It shows that header, sends it to the
		/// device and redraws the curve. The method returns 0 in every case.
		/// </summary>
		public int BodeplotNotify(Bodeplot.NotifyInfo ni)
		{
			switch (ni.ni)
			{
				case Bodeplot.NOFIFYINFO.HIGHLIGHT:
					if (ni.b)
					{
						fircontrols[Channel].firinfolabel.Background = new SolidColorBrush(bodeplot.GetColor(Channel));
						return 0;
					}
					else
						fircontrols[Channel].firinfolabel.Background = new SolidColorBrush(Colors.Transparent);
					break;
				case Bodeplot.NOFIFYINFO.FREQGAIN:
					fircontrols[Channel].SetParameter(ref globaldevicedata.firparameter[Channel].header);
					// The header goes to the device before the curve is recomputed, so the plot
					// matches what was just sent.
					fnPtrCommand(globaldevicedata.hdev, CMD.FIRHEADER, Channel, 0, ref globaldevicedata.firparameter[Channel].header);
					bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, Channel, globaldevicedata.firbypass[Channel] != 0);
					bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, Channel);
					bodeplot.UpdatePolyLine0(Channel);
					break;
			}
			return 0;
		}
		/// <summary>
		/// Stores the header carried by the event args and sends it with CMD.FIRHEADER. It then
		/// shows the stored copy back in the control and redraws the plot. int.Parse throws if the
		/// sender's Tag is not numeric.
		/// </summary>
		private void fircontrol_Parameter(object sender, RoutedEventArgs e)
		{
			FirParameterEventArgs fe = e as FirParameterEventArgs;
			FirControl did = sender as FirControl;
			int chan = int.Parse(did.Tag.ToString());
			int c = chan;
			globaldevicedata.firparameter[c].header = fe.firheader;
			fnPtrCommand(globaldevicedata.hdev, CMD.FIRHEADER, c, 0, ref globaldevicedata.firparameter[c].header);
			fircontrols[c].SetParameter(ref globaldevicedata.firparameter[c].header);
			bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, c, globaldevicedata.firbypass[c] != 0);
			bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, c);
			bodeplot.UpdatePolyLine0(c);
		}
		private void db_Click(object sender, RoutedEventArgs e)
		{
			// The 50 dB scale is chosen whenever the 25 dB radio button is not checked.
			bodeplot.Show50db = !rb25db.IsChecked.Value;
		}
		private void magnitudebtn_Click(object sender, RoutedEventArgs e)
		{
			bodeplot.ShowMagnitude = (bool)magnitudebtn.IsChecked;
		}

		private void channel_Click(object sender, RoutedEventArgs e)
		{
			// The radio button's Tag holds the channel index. Assigning Channel also moves that
			// channel to the front of the plot.
			int newchan = int.Parse((sender as RadioButton).Tag.ToString());
			Channel = newchan;
		}

		public void BringFirBankToForeground(int c)
		{
			bodeplot.ActiveChannel = c;
		}
		/// <summary>
		/// The setter also sets bodeplot.ActiveChannel, so bodeplot must be assigned before Channel
		/// is set.
		/// </summary>
		public int Channel
		{
			get { return channel; }
			set
			{
				channel = value;
				BringFirBankToForeground(value);
			}
		}

		public void CopyFirFilterCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			e.CanExecute = true;
		}

		public void CopyFirFilterCommandExecuted(object sender, ExecutedRoutedEventArgs e)
		{
		}

		public void PasteFirFilterCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			// Paste is enabled only while the clipboard holds data under "FIR", the format that
			// copyfir_Click writes.
			e.CanExecute = Clipboard.ContainsData("FIR");
		}

		public void PasteFirFilterCommandExecuted(object sender, ExecutedRoutedEventArgs e)
		{
			e.Handled = true;
		}

		/// <summary>
		/// Returns false at once when there is no device handle (hdev 0). The native call reads the
		/// parameters of Channel, but the results are stored in pix[chan].
		/// </summary>
		private bool GetFirPoints(int chan)
		{
			if (globaldevicedata.hdev == 0)
				return false;
			// The plot asks for one sample per horizontal pixel. A plot 600 pixels wide gives 600
			// points in each array.
			int asize = (int)bodeplot.bodeplot.Width;
			DSP.PIXELS[] pix = bodeplot.GetPixels();
			double[] fe = new double[asize];	// log magnitude
			double[] pe = new double[asize];	// deg phase
			double[] fa = new double[asize];	// lin amplitude
			double[] pa = new double[asize];	// rad phase
			try
			{
				int ret = GetFirPoints(globaldevicedata.hdev, Channel, ref globaldevicedata.firparameter[Channel], asize, fe, pe, fa, pa);
				// A nonzero return means the arrays were filled. A zero return leaves the pixels
				// untouched and falls through to return false.
				if (ret != 0)
				{
					for (int i = 0; i < asize; i++)
					{
						pix[chan].logM[i] = fe[i];
						pix[chan].degPh[i] = pe[i];
						pix[chan].linM[i] = fa[i];
						pix[chan].radPh[i] = pa[i];
					}
					return true;
				}
			}
			catch (DllNotFoundException) { }
			catch (Exception)
			{
				MessageBox.Show("Can not paste Fir!", "Error");
			}
			fe = null;
			pe = null;
			fa = null;
			pa = null;
			return false;
		}

		/// <summary>
		/// Calls CopyPasteFir with copy set to 0, which applies firparameter to channel chan and
		/// fills the four curve arrays. The return value is ignored, so the results are always
		/// copied into the pixels. The control is then refreshed from
		/// globaldevicedata.firparameter[chan].header, so callers pass that same element.
		/// </summary>
		public void PasteFir(ref DSP.MFIRPARAMETER firparameter,int chan)
		{
			int asize = (int)bodeplot.bodeplot.Width;
			DSP.PIXELS[] pix = bodeplot.GetPixels();
			double[] fe = new double[asize];	// log magnitude
			double[] pe = new double[asize];	// deg phase
			double[] fa = new double[asize];	// lin amplitude
			double[] pa = new double[asize];	// rad phase
			for (int i = 0; i < asize; i++)
			{
				// Before the native call, each linear amplitude sample starts at 1.0 and the other
				// arrays start at 0.
				fa[i] = 1.0;
			}
			CopyPasteFir(globaldevicedata.hdev, chan, ref firparameter, 0, asize, fe, pe, fa, pa);
			for (int i = 0; i < asize; i++)
			{
				pix[chan].logM[i] = fe[i];
				pix[chan].degPh[i] = pe[i];
				pix[chan].linM[i] = fa[i];
				pix[chan].radPh[i] = pa[i];
			}
			fircontrols[chan].SetParameter(ref globaldevicedata.firparameter[chan].header);
			bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, chan,globaldevicedata.firbypass[chan] != 0);
			bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, chan);
			bodeplot.UpdatePolyLine0(chan);
		}
		/// <summary>
		/// The sender is either a MenuItem or, through fircontrol1_PasteFir, a FirControl. In both
		/// cases its Tag gives the channel.
		/// </summary>
		private void pastefir_Click(object sender, RoutedEventArgs e)
		{
			int chan;
			MenuItem did = sender as MenuItem;
			if (did != null)
			{
				chan = int.Parse(did.Tag.ToString());
			}
			else
			{
				FirControl fd = sender as FirControl;
				chan = int.Parse(fd.Tag.ToString());
			}
			MemoryStream ms = Clipboard.GetData("FIR") as MemoryStream;
			// The method returns without a change when the clipboard holds no MemoryStream under
			// "FIR".
			if (ms == null)
				return;
			// The number of bytes read equals the marshalled size of MFIRPARAMETER, matching the
			// count that copyfir_Click writes.
			int rawsize = Marshal.SizeOf(default(DSP.MFIRPARAMETER));
			byte[] rawData = new byte[rawsize];
			ms.Read(rawData, 0, rawsize);
			IntPtr buffer = Marshal.AllocHGlobal(rawsize);
			Marshal.Copy(rawData, 0, buffer, rawsize);
			// Replaces the whole parameter struct of the channel before PasteFir applies it and
			// redraws.
			globaldevicedata.firparameter[chan] = (DSP.MFIRPARAMETER)Marshal.PtrToStructure(buffer, typeof(DSP.MFIRPARAMETER));
			Marshal.FreeHGlobal(buffer);
			PasteFir(ref globaldevicedata.firparameter[chan],chan);
		}

		/// <summary>
		/// Serializes the channel's MFIRPARAMETER through an unmanaged buffer into a MemoryStream,
		/// which goes on the clipboard under "FIR".
		/// </summary>
		private void copyfir_Click(object sender, RoutedEventArgs e)
		{
			DSP.MFIRPARAMETER fir = new DSP.MFIRPARAMETER();
			int chan;
			MenuItem did = sender as MenuItem;
			if (did != null)
			{
				chan = int.Parse(did.Tag.ToString());
			}
			else
			{
				FirControl fd = sender as FirControl;
				chan = int.Parse(fd.Tag.ToString());
			}
			// The size is taken from a default-built struct. The marshalled size depends only on
			// the type, so it equals the size of the struct copied next.
			int rawsize = Marshal.SizeOf(fir);
			fir = globaldevicedata.firparameter[chan];
			byte[] rawData = new byte[rawsize];
			MemoryStream ms = new MemoryStream(rawsize);
			IntPtr buffer = Marshal.AllocHGlobal(rawsize);
			Marshal.StructureToPtr(fir, buffer, true);
			Marshal.Copy(buffer, rawData, 0, rawsize);
			ms.Write(rawData, 0, rawsize);
			Clipboard.SetData("FIR", ms);
			Marshal.FreeHGlobal(buffer);
		}

		private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
			// The method does nothing until bodeplot has been assigned.
			if (bodeplot == null)
				return;
			if ((Boolean)e.NewValue == true)
			{
				bodeplot.Visibility = Visibility.Visible;
				// The loop bound 1 matches the one-channel arrays. Each channel is redrawn and its
				// header snapshotted into firheader.
				for (int i = 0; i < 1; i++)
				{
					FilterUpdated(i);
					firheader[i] = globaldevicedata.firparameter[i].header;
				}
				// Switches the shared plot to FIR data and then copies its display settings into
				// the toggle buttons, so the buttons show the plot's current state.
				bodeplot.Format = DATATYPE.FIRHEADER;
				bodeplot.ActiveChannel = Channel;
				rb25db.IsChecked = !bodeplot.Show50db;
				rb50db.IsChecked = bodeplot.Show50db;
				magnitudebtn.IsChecked = bodeplot.ShowMagnitude;
				phasebtn.IsChecked = !bodeplot.ShowMagnitude;
				resultbtn.IsChecked = bodeplot.ShowResult;
				sumbtn.IsChecked = bodeplot.ShowSum;
				includespeakerbtn.IsChecked = bodeplot.ShowSpeaker;
				includedelaybtn.IsChecked = bodeplot.ShowDelay;
			}
			else
				bodeplot.Visibility = Visibility.Collapsed;
		}

		/// <summary>
		/// The native ClearFir resets the channel's header and fills the curve arrays. Pixels,
		/// control and plot are updated only when it returns nonzero. An exception shows an error
		/// box.
		/// </summary>
		private void fircontrol_ClearFir(object sender, RoutedEventArgs e)
		{
			FirControl did = sender as FirControl;
			int chan = int.Parse(did.Tag.ToString());
			int c = chan;
			int asize = (int)bodeplot.bodeplot.Width;
			DSP.PIXELS[] pix = bodeplot.GetPixels();
			double[] fe = new double[asize];	// log magnitude
			double[] pe = new double[asize];	// deg phase
			double[] fa = new double[asize];	// lin amplitude
			double[] pa = new double[asize];    // rad phase
			for (int i = 0; i < asize; i++)
			{
				fa[i] = 1.0;
			}
			try
			{
				int ret = ClearFir(globaldevicedata.hdev, c, ref globaldevicedata.firparameter[c].header, asize, fe, pe, fa, pa);
				if (ret != 0)
				{
					for (int i = 0; i < asize; i++)
					{
						pix[c].logM[i] = fe[i];
						pix[c].degPh[i] = pe[i];
						pix[c].linM[i] = fa[i];
						pix[c].radPh[i] = pa[i];
					}
					fircontrols[c].SetParameter(ref globaldevicedata.firparameter[c].header);
					bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, c, globaldevicedata.firbypass[c] != 0);
					bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, c);
					bodeplot.UpdatePolyLine0(c);
				}
			}
			catch (Exception)
			{
				MessageBox.Show("Can not clear Fir!", "Error");
			}
			fe = null;
			pe = null;
			fa = null;
			pa = null;
		}
		/// <summary>
		/// Loads a FIR file into the channel's header. The result is handled the same way as in
		/// fircontrol_ClearFir.
		/// </summary>
		private void fircontrol_LoadFir(object sender, RoutedEventArgs e)
		{
			FirControl did = sender as FirControl;
			int chan = int.Parse(did.Tag.ToString());
			int c = chan;
			int asize = (int)bodeplot.bodeplot.Width;
			DSP.PIXELS[] pix = bodeplot.GetPixels();
			double[] fe = new double[asize];	// log magnitude
			double[] pe = new double[asize];	// deg phase
			double[] fa = new double[asize];	// lin amplitude
			double[] pa = new double[asize];	// rad phase
			for (int i = 0; i < asize; i++)
			{
				fe[i] = 1.0;
			}
			try
			{
				// fa is passed in the log-magnitude position and fe in the linear position. The
				// copy loop stores fa into logM and fe into linM, so the mapping stays consistent.
				// The linear array is the one prefilled with 1.0.
				int ret = LoadFirFile(globaldevicedata.hdev, c, ref globaldevicedata.firparameter[c].header, asize, fa, pe, fe, pa);
				if (ret != 0)
				{
					for (int i = 0; i < asize; i++)
					{
						pix[c].logM[i] = fa[i];
						pix[c].degPh[i] = pe[i];
						pix[c].linM[i] = fe[i];
						pix[c].radPh[i] = pa[i];
					}
					fircontrols[chan].SetParameter(ref globaldevicedata.firparameter[c].header);
					bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, c, globaldevicedata.firbypass[c] != 0);
					bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, c);
					bodeplot.UpdatePolyLine0(c);
				}
			}
			catch (Exception)
			{
				MessageBox.Show("Can not load Firfile!", "Error");
			}
			fa = null;
			pe = null;
			fe = null;
			pa = null;
		}
		private void fircontrol_ExportFir(object sender, RoutedEventArgs e)
		{
			FirControl did = sender as FirControl;
			int chan = int.Parse(did.Tag.ToString());
			int c = chan;
			try
			{
				// The return value is ignored. An error box appears only when the call throws.
				ExportFir(globaldevicedata.hdev, c);
			}
			catch
			{
				MessageBox.Show("Can not export to Firfile!", "Error");
			}
		}
		/// <summary>
		/// Stores the bypass flag as 0 or 1 and sends it with CMD.FIRBYPASS. The FIR response is
		/// then recomputed with that flag.
		/// </summary>
		private void fircontrol_BypassFir(object sender, RoutedEventArgs e)
		{
			FirParameterEventArgs fe = e as FirParameterEventArgs;
			FirControl did = sender as FirControl;
			int chan = int.Parse(did.Tag.ToString());
			int c = chan;
			globaldevicedata.firbypass[c] = Convert.ToInt32(fe.bypass);
			fnIntCommand(globaldevicedata.hdev, CMD.FIRBYPASS, c, 0, globaldevicedata.firbypass[c]);
			bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, c, globaldevicedata.firbypass[c] != 0);
			bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, c);
			bodeplot.UpdatePolyLine0(c);
		}
		private void fircontrol_TrimChanged(object sender, RoutedEventArgs e)
		{
			FirParameterEventArgs fe = e as FirParameterEventArgs;
			FirControl did = sender as FirControl;
			int chan = int.Parse(did.Tag.ToString());
			int c = chan;
			// The trim is stored in the channel's crossover struct, so both the MXOVER and
			// FIRHEADER curves are recomputed before the redraw.
			globaldevicedata.xoverarray[c].xoverex.trim = fe.trim;
			fnFloatCommand(globaldevicedata.hdev, CMD.TRIM, c, 0, globaldevicedata.xoverarray[c].xoverex.trim);
			bodeplot.CalculateFilter0(DATATYPE.MXOVER, c);
			bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, c);
			bodeplot.UpdatePolyLine0(c);
		}
		private void fircontrol_MuteChanged(object sender, RoutedEventArgs e)
		{
			FirParameterEventArgs fe = e as FirParameterEventArgs;
			FirControl did = sender as FirControl;
			int chan = int.Parse(did.Tag.ToString());
			int c = chan;
			// Mute is stored as 0 or 1 and sent with CMD.MUTE. Only the FIRHEADER curve is
			// recomputed, because the FIR response itself does not change.
			globaldevicedata.mute[c] = Convert.ToInt32(fe.mute);
			fnIntCommand(globaldevicedata.hdev, CMD.MUTE, c, 0, globaldevicedata.mute[c]);
			bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, c);
			bodeplot.UpdatePolyLine0(c);
		}

		private void fircontrol1_CopyFir(object sender, RoutedEventArgs e)
		{
			// Reuses the menu handler, which sees a sender that is not a MenuItem and takes the
			// channel from the FirControl's Tag.
			copyfir_Click(sender, e);
		}

		private void fircontrol1_PasteFir(object sender, RoutedEventArgs e)
		{
			pastefir_Click(sender, e);
		}
	}
}
