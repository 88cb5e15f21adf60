/*
 * A WPF control that edits a five-filter line-array EQ bank and keeps three things in step: the
 * parameters stored in globaldevicedata.linearrayeqarray, the EQControl widgets in eqfilterbank,
 * and the curves drawn by bodeplot. Filter edits come from the widgets (eq_Parameter), from
 * dragging on the plot (BodeplotNotify), from flattening or from a clipboard paste. Each one
 * updates the stored parameter, recomputes the plot curves and passes the parameter to the native
 * fnPtrCommand together with the device handle. globaldevicedata, bodeplot and eqfilterbank are
 * public fields that must be assigned before Init runs or the control becomes visible. Widget
 * events are hooked up when the control is shown and unhooked when it is hidden.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using System.Runtime.InteropServices;
using DSP;
using System.Windows.Input;
using System.IO;

namespace DSPControllerUI
{
	public partial class LineArrayEQWindow : UserControl
	{
		/// <summary>
		/// Routed commands owned by this control; their CanExecute and Executed handlers are
		/// defined further down.
		/// </summary>
		public static RoutedCommand CopyEQFilterBankCommand = new RoutedCommand("CopyEQFilterBankCommand", typeof(LineArrayEQWindow));
		public static RoutedCommand PasteEQFilterBankCommand = new RoutedCommand("PasteEQFilterBankCommand", typeof(LineArrayEQWindow));

		public DEVICE globaldevicedata = null;
		int fingerprint;
		public Bodeplot bodeplot = null;
		public EQFilterBank eqfilterbank = null;

		/// <summary>
		/// Holds the single output radio button, taken from the XAML element out1 in the
		/// constructor.
		/// </summary>
		public RadioButton[] outp = new RadioButton[1];
		
		/// <summary>
		/// Backing field for Channel; the highlight branch of BodeplotNotify reads it directly, so
		/// reading it reloads nothing.
		/// </summary>
		private int channel;
		
		public LineArrayEQWindow()
		{
			this.InitializeComponent();
			outp[0] = out1;
		}

		/// <summary>
		/// For output 0, loads each of the five stored filters into its widget and computes its
		/// curve, then calls CalculateFilter0 and CalculateFilter00, which in every path here run
		/// after the per-filter calculations.
		/// </summary>
		public void Init()
		{
			for (int ou = 0; ou < 1; ou++)
			{
				for (int i = 0; i < 5; i++)
				{
					eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.linearrayeqarray[ou, i].eq);
					bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, ou, i);
				}
				bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, ou);
				bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, ou);
			}
		}
		
		private void includespeaker_Click(object sender, RoutedEventArgs e)
		{
			bodeplot.ShowSpeaker = (bool)includespeakerbtn.IsChecked;
		}

		private void includedelay_Click(object sender, RoutedEventArgs e)
		{
			bodeplot.ShowDelay = (bool)includedelaybtn.IsChecked;
		}

		private void result_Click(object sender, RoutedEventArgs e)
		{
			bodeplot.ShowResult = (bool)resultbtn.IsChecked;
		}

		private void sum_Click(object sender, RoutedEventArgs e)
		{
			bodeplot.ShowSum = (bool)sumbtn.IsChecked;
		}

		/// <summary>
		/// Recomputes filter eq of channel c from its own stored parameter at the plot's current
		/// sample rate, then refreshes the curves; it neither sends to the device nor updates the
		/// widgets.
		/// </summary>
		public void FilterUpdated(int c, int eq)
		{
			globaldevicedata.linearrayeqarray[c, eq].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.linearrayeqarray[c, eq].eq);
			bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, c, eq);
			bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, c);
			bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, c);
		}

		/// <summary>
		/// Handles plot callbacks for the filter ni.filterpoint. On highlight, channel 0 gets a
		/// green label and channel 1 an orange one, while other channels keep their style. Clearing
		/// the highlight sets the label black. For FREQGAIN and QUALITY, the stored parameter is
		/// shown in the widget and sent to the device. Every path returns 0.
		/// </summary>
		public int BodeplotNotify(Bodeplot.NotifyInfo ni)
		{
			switch (ni.ni)
			{
				case Bodeplot.NOFIFYINFO.HIGHLIGHT:
					if (ni.b == true)
					{
						switch (channel)
						{
							case 0:
								eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)this.FindResource("GreenLabelStyle");
								break;
							case 1:
								eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)this.FindResource("OrangeLabelStyle");
								break;
						}
						return 0;
					}
					eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)this.FindResource("BlackLabelStyle");
					break;
				case Bodeplot.NOFIFYINFO.FREQGAIN:
					// Rounds a positive frequency to the nearest integer by adding 0.5 and
					// truncating; for example, 999.6 becomes 1000.
					eqfilterbank.eqcontrols[ni.filterpoint].SetFreq((int)(globaldevicedata.linearrayeqarray[Channel, ni.filterpoint].eq.freq + 0.5));
					eqfilterbank.eqcontrols[ni.filterpoint].SetGain(globaldevicedata.linearrayeqarray[Channel, ni.filterpoint].eq.gain);
					fnPtrCommand(globaldevicedata.hdev, CMD.LINEARRAYEQ, Channel, ni.filterpoint, ref globaldevicedata.linearrayeqarray[Channel, ni.filterpoint].eq);
					break;
				case Bodeplot.NOFIFYINFO.QUALITY:
					eqfilterbank.eqcontrols[ni.filterpoint].SetQ(globaldevicedata.linearrayeqarray[Channel, ni.filterpoint].eq.quality);
					fnPtrCommand(globaldevicedata.hdev, CMD.LINEARRAYEQ, Channel, ni.filterpoint, ref globaldevicedata.linearrayeqarray[Channel, ni.filterpoint].eq);
					break;
			}
			return 0;
		}
		
		/// <summary>
		/// The sender's Tag holds the filter index. The edited parameter is sent to the device
		/// first, then the stored filter is rebuilt from it, and the stored result is written back
		/// into the widget before the curves and the polyline are refreshed.
		/// </summary>
		private void eq_Parameter(object sender, RoutedEventArgs e)
		{
			EQParameterEventArgs args = e as EQParameterEventArgs;
			EQControl o = sender as EQControl; 
			int n = int.Parse(o.Tag.ToString());
			
			fnPtrCommand(globaldevicedata.hdev, CMD.LINEARRAYEQ, Channel, n, ref args.eq);

			globaldevicedata.linearrayeqarray[Channel, n].Parameter(bodeplot.GetSampleRate(), ref args.eq);
			eqfilterbank.eqcontrols[n].SetParameter(ref globaldevicedata.linearrayeqarray[Channel, n].eq);
			
			bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, Channel, n);
			bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, Channel);
			bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, Channel);
			bodeplot.UpdatePolyLine0(Channel);
		}
		
		private void db_Click(object sender, RoutedEventArgs e)
		{
			// The 50 dB scale is used whenever the 25 dB radio button is not checked.
			bodeplot.Show50db = !(bool)rb25db.IsChecked;
		}

		private void magnitudebtn_Click(object sender, RoutedEventArgs e)
		{
			bodeplot.ShowMagnitude = (bool)magnitudebtn.IsChecked;
		}
		 
		/// <summary>
		/// The radio button's Tag is the channel number; assigning Channel also reloads the
		/// widgets.
		/// </summary>
		private void channel_Click(object sender, RoutedEventArgs e)
		{
			int j = int.Parse((sender as RadioButton).Tag.ToString());
			Channel = j;
		}

		/// <summary>
		/// Sets the plot's active channel, then loads the five stored filters of Channel into the
		/// widgets; the Channel setter calls this after storing the new value.
		/// </summary>
		public void BringEQBankToForeground(int c)
		{
			bodeplot.ActiveChannel = c;
			for (int i = 0; i < 5; i++)
				eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.linearrayeqarray[Channel, i].eq);
		}
				
		/// <summary>
		/// After the user confirms, each of the five filters gets gain 0. Shelves and OFF filters
		/// keep their type, and any other type becomes a PEQ. Each filter is recomputed, shown,
		/// plotted and sent, and the summed curves are computed once after the loop.
		/// </summary>
		private void eqflat_Click(object sender, RoutedEventArgs e)
		{
			if (MessageBox.Show("All filters will be reset!\nDo you want to continue?", "Flatten EQ", MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No) != MessageBoxResult.Yes)
				return;
				
			for (int i = 0; i < 5; i++)
			{
				if (globaldevicedata.linearrayeqarray[Channel, i].eq.type == DSP.FILTERTYPES.LOSHELV ||
				    globaldevicedata.linearrayeqarray[Channel, i].eq.type == DSP.FILTERTYPES.HISHELV ||
				    globaldevicedata.linearrayeqarray[Channel, i].eq.type == DSP.FILTERTYPES.OFF)
					globaldevicedata.linearrayeqarray[Channel, i].eq.gain = 0.0f;
				else
				{
					globaldevicedata.linearrayeqarray[Channel, i].eq.type = DSP.FILTERTYPES.PEQ;
					globaldevicedata.linearrayeqarray[Channel, i].eq.gain = 0.0f;
				}
				globaldevicedata.linearrayeqarray[Channel, i].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.linearrayeqarray[Channel, i].eq);
				eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.linearrayeqarray[Channel, i].eq);
				bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, Channel, i);
				fnPtrCommand(globaldevicedata.hdev, CMD.LINEARRAYEQ, Channel, i, ref globaldevicedata.linearrayeqarray[Channel, i].eq);
			}
			bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, Channel);
			bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, Channel);
			bodeplot.UpdatePolyLine0(Channel);

		}
		
		/// <summary>
		/// The setter always reloads the widgets, even when the value does not change.
		/// </summary>
		public int Channel
		{
			set
			{
				channel = value;
				BringEQBankToForeground(value);
			}
			get
			{
				return channel;
			}
		}

		/// <summary>
		/// Native entry point that takes the device handle, a command, a channel, a filter index
		/// and the filter parameter by reference.
		/// </summary>
		[DllImport("RCM28DSPUI", EntryPoint = "fnPtrCommand")]
		private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref DSP.EQPARAMETER ptr);
		public void CopyEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			e.CanExecute = true;
		}

		public void CopyEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
		{
		}

		public void PasteEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			// Paste is enabled only while the clipboard holds data in the custom line-array
			// format.
			e.CanExecute = Clipboard.ContainsData("LINEARRAYEQFILTERBANK");
		}

		public void PasteEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
		{
			e.Handled = true;
		}

		/// <summary>
		/// The menu item's Tag gives the target channel c. Marshal.SizeOf(EQBANK) bytes are read
		/// from the clipboard stream into unmanaged memory and rebuilt as an EQBANK. nrofeq is
		/// capped at 5, so a bank that claims 8 filters applies only the first five. The widgets
		/// change only when c is the visible channel; the plot and the device are updated in either
		/// case.
		/// </summary>
		private void pasteeqbank_Click(object sender, RoutedEventArgs e)
		{
			MenuItem m = sender as MenuItem;
			int c = int.Parse(m.Tag.ToString());

			MemoryStream stream = (MemoryStream)Clipboard.GetData("LINEARRAYEQFILTERBANK");
			EQBANK eqbank = new EQBANK();
			int size = Marshal.SizeOf(eqbank);
			byte[] bytes = new byte[size];
			stream.Read(bytes, 0, size);
			IntPtr ptr = Marshal.AllocHGlobal(size);
			Marshal.Copy(bytes, 0, ptr, size);
			eqbank = (EQBANK)Marshal.PtrToStructure(ptr, typeof(EQBANK));
			Marshal.FreeHGlobal(ptr);

			if (eqbank.nrofeq > 5)
				eqbank.nrofeq = 5;

			for (int i = 0; i < eqbank.nrofeq; i++)
			{
				globaldevicedata.linearrayeqarray[c, i].Parameter(bodeplot.GetSampleRate(), ref eqbank.eqs[i]);
				if (Channel == c)
					eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.linearrayeqarray[c, i].eq);
				bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, c, i);
				fnPtrCommand(globaldevicedata.hdev, CMD.LINEARRAYEQ, c, i, ref globaldevicedata.linearrayeqarray[c, i].eq);
			}
			bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, c);
			bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, c);
			bodeplot.UpdatePolyLine0(c);
		}		
		
		/// <summary>
		/// Fills the first five of a ten-slot eqs array from channel c and sets nrofeq to 5. The
		/// struct is marshalled into unmanaged memory, copied into a byte array and a MemoryStream,
		/// and placed on the clipboard under the custom format name that paste looks for.
		/// </summary>
		private void copyeqbank_Click(object sender, RoutedEventArgs e)
		{
			MenuItem m = sender as MenuItem;
			int c = int.Parse(m.Tag.ToString());

			EQBANK eqbank = new EQBANK();
			eqbank.eqs = new DSP.EQPARAMETER[10];
			int size = Marshal.SizeOf(eqbank);
			eqbank.nrofeq = 5;
			for (int i = 0; i < 5; i++)
				eqbank.eqs[i] = globaldevicedata.linearrayeqarray[c, i].eq;
			
			byte[] bytes = new byte[size];
			MemoryStream stream = new MemoryStream(size);
			
			IntPtr ptr = Marshal.AllocHGlobal(size);
			Marshal.StructureToPtr(eqbank, ptr, true);
			Marshal.Copy(ptr, bytes, 0, size);
			stream.Write(bytes, 0, size);

			Clipboard.SetData("LINEARRAYEQFILTERBANK", stream);
			Marshal.FreeHGlobal(ptr);
		}
		
		/// <summary>
		/// When shown, the control subscribes eq_Parameter on every widget and adds "Allpass" only
		/// if it is missing, so showing the control again adds no duplicates. It then copies the
		/// plot's scale and view settings into the radio buttons and the toggle states into the
		/// plot. When hidden, it unsubscribes, which matches the subscription so that handlers do
		/// not pile up.
		/// </summary>
		private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
			if (eqfilterbank == null)
				return;
			if ((bool)e.NewValue == true)
			{
				for (int i=0; i<eqfilterbank.eqcontrols.Length; i++)
				{
					eqfilterbank.eqcontrols[i].Parameter += eq_Parameter;
					if (!eqfilterbank.eqcontrols[i].eqfilter.Items.Contains("Allpass"))
						eqfilterbank.eqcontrols[i].eqfilter.Items.Add("Allpass");
					eqfilterbank.eqcontrols[i].Format = "LINEARRAYEQ";
				}
				// Five widget widths plus one margin each; for example, a width of 100 and a
				// margin of 4 give 520.
				eqfilterbank.Width = 5.0 * (eqfilterbank.eqcontrols[0].Width + eqfilterbank.eqcontrols[1].Margin.Left);
				bodeplot.Visibility = eqfilterbank.Visibility = Visibility.Visible;
				bodeplot.Format = DATATYPE.LINEARRAYEQ;
				bodeplot.ActiveChannel = Channel;
				rb25db.IsChecked = !bodeplot.Show50db;
				rb50db.IsChecked = bodeplot.Show50db;
				magnitudebtn.IsChecked = bodeplot.ShowMagnitude;
				phasebtn.IsChecked = !bodeplot.ShowMagnitude;
				bodeplot.ShowResult = resultbtn.IsChecked == true;
				bodeplot.ShowSum = sumbtn.IsChecked == true;
				bodeplot.ShowSpeaker = includespeakerbtn.IsChecked == true;
				bodeplot.ShowDelay = includedelaybtn.IsChecked == true;
			}
			else
			{
				for (int i=0; i<eqfilterbank.eqcontrols.Length; i++)
				{
					eqfilterbank.eqcontrols[i].Parameter -= eq_Parameter;
				}
				bodeplot.Visibility = eqfilterbank.Visibility = Visibility.Hidden;
			}
		}
	}
}
