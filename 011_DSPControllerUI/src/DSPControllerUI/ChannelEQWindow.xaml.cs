/*
 * Edits the EQ of one selected output channel using a filter bank of EQ controls and a shared Bode
 * plot, both backed by globaldevicedata.channeleqarray. An edit made in a control (eq_Parameter)
 * or by dragging on the plot (BodeplotNotify) is stored in that array, sent to the device through
 * fnPtrCommand, and redrawn with CalculateFilter followed by CalculateFilter0 and
 * CalculateFilter00. Setting Channel reloads the ten controls from the array for that channel. A
 * whole bank can be copied to and pasted from the clipboard as the marshalled bytes of a
 * DSP.EQBANK. Showing the window attaches the controls' Parameter handlers and syncs the plot
 * options, and hiding it detaches them.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using System.Runtime.InteropServices;

namespace DSPControllerUI
{
	/// <summary>
	/// Interaction logic for ChannelEQWindow.xaml
	/// </summary>
	public partial class ChannelEQWindow : UserControl
	{
		#region Datamembers
		/// <summary>
		/// Shared device state: channeleqarray is indexed [channel, filter], and hdev is the handle
		/// passed to every native command here.
		/// </summary>
		public DEVICE globaldevicedata;
		int fingerprint;
		/// <summary>
		/// Plot that this window drives through its format, active channel and display flags; it
		/// also supplies the sample rate used whenever a filter is recomputed.
		/// </summary>
		public Bodeplot bodeplot;
		/// <summary>
		/// The methods here index eqcontrols 0 to 9 directly, so the bank is expected to hold at
		/// least ten controls.
		/// </summary>
		public EQFilterBank eqfilterbank;
		/// <summary>
		/// Routed commands owned by this type; whether they are enabled is decided by the
		/// CanExecute handlers below.
		/// </summary>
		public static RoutedCommand CopyEQFilterBankCommand = new RoutedCommand("CopyEQFilterBankCommand", typeof(ChannelEQWindow));
		public static RoutedCommand PasteEQFilterBankCommand = new RoutedCommand("PasteEQFilterBankCommand", typeof(ChannelEQWindow));
		#endregion

		#region DLL-Interface-Methods
		/// <summary>
		/// Sends one filter's EQPARAMETER for channel c and filter idx to device h, with cmd
		/// selecting the target block (always CMD.CHANNELEQ here); every caller in this class
		/// ignores the return value.
		/// </summary>
		[DllImport("TGXDSPUI")]
		static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref DSP.EQPARAMETER ptr);
		#endregion

		#region C'Tor
		/// <summary>
		/// CTOR
		/// </summary>
		public ChannelEQWindow()
		{
			InitializeComponent();
		}

		/// <summary>
		/// Adjusts each control's filter-type list for channel EQ by removing Notch, LoshelvQ and
		/// HishelvQ and adding Allpass; the Contains checks leave the list unchanged when this runs
		/// again.
		/// </summary>
		private void CheckFiltertypes()
		{
			for (int i = 0; i < eqfilterbank.eqcontrols.Length; i++)
			{
				if (eqfilterbank.eqcontrols[i].eqfilter.Items.Contains("Notch")) eqfilterbank.eqcontrols[i].eqfilter.Items.Remove("Notch");
				if (eqfilterbank.eqcontrols[i].eqfilter.Items.Contains("LoshelvQ")) eqfilterbank.eqcontrols[i].eqfilter.Items.Remove("LoshelvQ");
                if (eqfilterbank.eqcontrols[i].eqfilter.Items.Contains("HishelvQ")) eqfilterbank.eqcontrols[i].eqfilter.Items.Remove("HishelvQ");
                if (!eqfilterbank.eqcontrols[i].eqfilter.Items.Contains("Allpass")) eqfilterbank.eqcontrols[i].eqfilter.Items.Add("Allpass");
            }
		}
        #endregion

        #region Public-Methods
        /// <summary>
        /// Set Number of channels
        /// </summary>
        public void setNrOfChannels()
		{
		}
		#endregion

		#region Event-Handler
		private void includespeaker_Click(object sender, RoutedEventArgs e)
		{
			// Each toggle maps straight onto a Bodeplot display flag; the visibility handler
			// re-applies the same flags but guards them with HasValue.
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

		/// <summary>
		/// Recomputes filter eq of channel c from its stored parameters at the plot's sample rate,
		/// then redraws that filter and the channel's combined curves; unlike eq_Parameter it
		/// neither sends to the device nor calls UpdatePolyLine0.
		/// </summary>
		public void FilterUpdated(int c, int eq)
		{
			globaldevicedata.channeleqarray[c, eq].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.channeleqarray[c, eq].eq);
			bodeplot.CalculateFilter(DATATYPE.CHANNELEQ, c, eq);
            bodeplot.CalculateFilter0(DATATYPE.CHANNELEQ, c);
            bodeplot.CalculateFilter00(DATATYPE.CHANNELEQ, c);
        }

		/// <summary>
		/// Callback from the plot for a filter point, where ni.filterpoint is both the control
		/// index and the filter index within the current Channel; it always returns 0.
		/// </summary>
		public int BodeplotNotify(Bodeplot.NotifyInfo ni)
        {
            switch (ni.ni)
			{
			    case Bodeplot.NOFIFYINFO.HIGHLIGHT:
				    if (ni.b)
				    {
                        // The highlight colour depends on the channel index 0 to 7; any other
                        // channel leaves the label style unchanged.
                        switch (Channel)
                        {
                            case 0: eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)(this.FindResource("GreenLabelStyle")); break;
                            case 1: eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)(this.FindResource("OrangeLabelStyle")); break;
                            case 2: eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)(this.FindResource("RedLabelStyle")); break;
                            case 3: eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)(this.FindResource("YellowLabelStyle")); break;
                            case 4: eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)(this.FindResource("LightBlueLabelStyle")); break;
                            case 5: eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)(this.FindResource("MagentaLabelStyle")); break;
                            case 6: eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)(this.FindResource("WhiteLabelStyle")); break;
                            case 7: eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)(this.FindResource("GrayLabelStyle")); break;
                        }
				    }
				    else
				    {
					    eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)(this.FindResource("BlackLabelStyle"));
				    }
				    break;
			    case Bodeplot.NOFIFYINFO.FREQGAIN:
				    // The frequency is rounded by adding 0.5 and truncating, so 999.6 becomes
				    // 1000. The controls and the device both receive the values currently held in
				    // channeleqarray for this point.
				    eqfilterbank.eqcontrols[ni.filterpoint].SetFreq((int)(globaldevicedata.channeleqarray[Channel, ni.filterpoint].eq.freq + 0.5));
				    eqfilterbank.eqcontrols[ni.filterpoint].SetGain(globaldevicedata.channeleqarray[Channel, ni.filterpoint].eq.gain);
				    fnPtrCommand(globaldevicedata.hdev, CMD.CHANNELEQ, Channel, ni.filterpoint, ref globaldevicedata.channeleqarray[Channel, ni.filterpoint].eq);
				    break;
			    case Bodeplot.NOFIFYINFO.QUALITY:
				    eqfilterbank.eqcontrols[ni.filterpoint].SetQ(globaldevicedata.channeleqarray[Channel, ni.filterpoint].eq.quality);
				    fnPtrCommand(globaldevicedata.hdev, CMD.CHANNELEQ, Channel, ni.filterpoint, ref globaldevicedata.channeleqarray[Channel, ni.filterpoint].eq);
				    break;
			}
			return 0;
		}

		/// <summary>
		/// Handles a control's Parameter event, attached in the visibility handler; the control's
		/// Tag holds its filter index as text. The raw event values go to the device first, then
		/// Parameter recomputes the stored filter, and the control is refreshed from the stored
		/// result before the plot is redrawn.
		/// </summary>
		private void eq_Parameter(object sender, RoutedEventArgs e)
		{
			EQParameterEventArgs eqeventargs = e as EQParameterEventArgs;
			EQControl eqc = sender as EQControl;
			int filter = int.Parse(eqc.Tag.ToString());
			
            fnPtrCommand(globaldevicedata.hdev, CMD.CHANNELEQ, Channel, filter, ref eqeventargs.eq);
            globaldevicedata.channeleqarray[Channel, filter].Parameter(bodeplot.GetSampleRate(), ref eqeventargs.eq);
            eqfilterbank.eqcontrols[filter].SetParameter(ref globaldevicedata.channeleqarray[Channel, filter].eq);
            bodeplot.CalculateFilter(DATATYPE.CHANNELEQ, Channel, filter);
            bodeplot.CalculateFilter0(DATATYPE.CHANNELEQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.CHANNELEQ, Channel);
            bodeplot.UpdatePolyLine0(Channel);
		}
		#endregion

		#region Ui Handler
		private void db_Click(object sender, RoutedEventArgs e)
		{
			// The 50 dB range is used whenever the 25 dB button is not checked.
			bodeplot.Show50db = !rb25db.IsChecked.Value;
		}

		private void magnitudebtn_Click(object sender, RoutedEventArgs e)
		{
			bodeplot.ShowMagnitude = magnitudebtn.IsChecked.Value;
		}

		private void channel_Click(object sender, RoutedEventArgs e)
		{
			// The radio button's Tag holds the channel number, and assigning Channel reloads the
			// bank for it.
			int channel = int.Parse((sender as RadioButton).Tag.ToString());
			this.Channel = channel;
		}
		#endregion

		#region Channel Eq Bank
		/// <summary>
		/// The plot follows c, but the controls load from Channel. Both callers here pass the value
		/// already stored in channel, so the two agree.
		/// </summary>
		public void BringEQBankToForeground(int c)
		{
			bodeplot.ActiveChannel = c;
			CheckFiltertypes();
			for (int i = 0; i < 10; i++)
			{
				eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.channeleqarray[Channel, i].eq);
			}
		}

		private void eqflat_Click(object sender, RoutedEventArgs e)
		{
			// Nothing changes unless the user explicitly picks Yes, and the dialog's default
			// button is No.
			if (MessageBox.Show("All filters will be reset!\nDo you want to continue?",
								"Flatten EQ",
								MessageBoxButton.YesNo,
								MessageBoxImage.Warning,
								MessageBoxResult.No) != MessageBoxResult.Yes) return;
			for (int i = 0; i < 10; i++)
			{
				// Shelving and Linkwitz filters keep their type and only get zero gain. Every
				// other type becomes PEQ with zero gain, which leaves the response flat.
				if ((globaldevicedata.channeleqarray[Channel, i].eq.type == DSP.FILTERTYPES.LOSHELV) ||
					(globaldevicedata.channeleqarray[Channel, i].eq.type == DSP.FILTERTYPES.HISHELV) ||
                    (globaldevicedata.channeleqarray[Channel, i].eq.type == DSP.FILTERTYPES.LOSHELVQ) ||
                    (globaldevicedata.channeleqarray[Channel, i].eq.type == DSP.FILTERTYPES.HISHELVQ) ||
                    (globaldevicedata.channeleqarray[Channel, i].eq.type == DSP.FILTERTYPES.LINKWITZ))
				{
				    globaldevicedata.channeleqarray[Channel, i].eq.gain = 0.0f;
				}
				else
				{
                    globaldevicedata.channeleqarray[Channel, i].eq.type = DSP.FILTERTYPES.PEQ;
				    globaldevicedata.channeleqarray[Channel, i].eq.gain = 0.0f;
				}
				globaldevicedata.channeleqarray[Channel, i].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.channeleqarray[Channel, i].eq);
			    eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.channeleqarray[Channel, i].eq);
			    bodeplot.CalculateFilter(DATATYPE.CHANNELEQ, Channel, i);
			    // Each filter is recomputed, shown, plotted and sent in turn, and the combined
			    // curves are computed once after the loop.
			    fnPtrCommand(globaldevicedata.hdev, CMD.CHANNELEQ, Channel, i, ref globaldevicedata.channeleqarray[Channel, i].eq);
			}
            bodeplot.CalculateFilter0(DATATYPE.CHANNELEQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.CHANNELEQ, Channel);
            bodeplot.UpdatePolyLine0(Channel);
		}
		#endregion
		/// <summary>
		/// The setter always reloads the bank, even when the value has not changed.
		/// </summary>
		public int Channel
		{
			get
			{
				return channel;
			}
			set
			{
				channel = value;
				this.BringEQBankToForeground(value);
			}
		}
		private int channel;
		public void CopyEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			e.CanExecute = true;
		}

		public void CopyEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
		{
		}

		public void PasteEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			// Paste is enabled only while the clipboard holds data in the format written by
			// copyeqbank_Click.
			e.CanExecute = Clipboard.ContainsData("CHANNELEQFILTERBANK");
		}

		public void PasteEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
		{
			e.Handled = true;
		}

		/// <summary>
		/// The target channel comes from the menu item's Tag rather than from Channel, so the
		/// controls are refreshed only when that channel is the one on display.
		/// </summary>
		private void pasteeqbank_Click(object sender, RoutedEventArgs e)
		{
			MenuItem item = sender as MenuItem;
			int channel = int.Parse(item.Tag.ToString());
			MemoryStream ms = (MemoryStream)Clipboard.GetData("CHANNELEQFILTERBANK");
			DSP.EQBANK b = new DSP.EQBANK();
			// The buffer is sized to the marshalled DSP.EQBANK. The stream bytes are copied into
			// unmanaged memory and marshalled back into the struct, which reverses what
			// copyeqbank_Click does.
			int sizebank = Marshal.SizeOf(b);
			byte[] bank = new byte[sizebank];
			ms.Read(bank, 0, sizebank);
			IntPtr u = Marshal.AllocHGlobal(sizebank);
			Marshal.Copy(bank, 0, u, sizebank);
			b = (DSP.EQBANK)Marshal.PtrToStructure(u, typeof(DSP.EQBANK));
			Marshal.FreeHGlobal(u);
			// The count is clamped to the ten filters per channel. A bank claiming 12 applies 10,
			// and one claiming 4 replaces only the first four.
			if (b.nrofeq > 10) b.nrofeq = 10;
			for (int i = 0; i < b.nrofeq; i++)
			{
				// The pasted parameters are recomputed at the current sample rate before they are
				// stored.
				globaldevicedata.channeleqarray[channel, i].Parameter(bodeplot.GetSampleRate(), ref b.eqs[i]);
				if (this.Channel == channel)
				{
					eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.channeleqarray[channel, i].eq);
				}
				bodeplot.CalculateFilter(DATATYPE.CHANNELEQ, channel, i);
				fnPtrCommand(globaldevicedata.hdev, CMD.CHANNELEQ, channel, i, ref globaldevicedata.channeleqarray[channel, i].eq);
			}
            bodeplot.CalculateFilter0(DATATYPE.CHANNELEQ, channel);
            bodeplot.CalculateFilter00(DATATYPE.CHANNELEQ, channel);
            bodeplot.UpdatePolyLine0(channel);
        }

		/// <summary>
		/// Takes a snapshot of all ten filters of the channel named in the menu item's Tag.
		/// </summary>
		private void copyeqbank_Click(object sender, RoutedEventArgs e)
		{
			MenuItem item = sender as MenuItem;
			int channel = int.Parse(item.Tag.ToString());
			DSP.EQBANK b = new DSP.EQBANK();
			b.eqs = new DSP.EQPARAMETER[10];
			int sizebank = Marshal.SizeOf(b);
			b.nrofeq = 10;
			for (int i = 0; i < 10; i++)
			{
				b.eqs[i] = globaldevicedata.channeleqarray[channel, i].eq;
			}
			byte[] bank = new byte[sizebank];
			MemoryStream ms = new MemoryStream(sizebank);
			IntPtr roh = Marshal.AllocHGlobal(sizebank);
			// Marshals the bank into unmanaged memory and copies those bytes into bank. The memory
			// is then freed, and the bytes are put on the clipboard inside a MemoryStream under
			// the custom format name.
			Marshal.StructureToPtr(b, roh, true);
			Marshal.Copy(roh, bank, 0, sizebank);
			Marshal.FreeHGlobal(roh);
			ms.Write(bank, 0, sizebank);
			Clipboard.SetData("CHANNELEQFILTERBANK", ms);
		}

		/// <summary>
		/// Showing the window attaches eq_Parameter to each control, and hiding it removes that
		/// handler again. Without the removal, each later show would add another subscription, and
		/// a single edit would then reach the device several times.
		/// </summary>
		private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
			// Setup is skipped until eqfilterbank has been assigned.
			if (eqfilterbank == null) return;
			if ((bool)e.NewValue)
			{
				BringEQBankToForeground(Channel);
				for (int i = 0; i < eqfilterbank.eqcontrols.Length; i++)
				{
					eqfilterbank.eqcontrols[i].Parameter += new RoutedEventHandler(eq_Parameter);
					eqfilterbank.eqcontrols[i].Format = "CHANNELEQ";
				}
				// The bank is sized for ten controls plus their spacing; for example, a width of
				// 60 and a left margin of 5 give 650.
				eqfilterbank.Width = 10.0 * (eqfilterbank.eqcontrols[0].Width + eqfilterbank.eqcontrols[1].Margin.Left);
				bodeplot.Visibility = eqfilterbank.Visibility = System.Windows.Visibility.Visible;
				bodeplot.Format = DATATYPE.CHANNELEQ;
				bodeplot.ActiveChannel = Channel;
				rb25db.IsChecked = !bodeplot.Show50db;
				rb50db.IsChecked = bodeplot.Show50db;
				magnitudebtn.IsChecked = bodeplot.ShowMagnitude;
				phasebtn.IsChecked = !bodeplot.ShowMagnitude;
                // The HasValue guard treats an indeterminate toggle as off.
                bodeplot.ShowResult = resultbtn.IsChecked.HasValue && resultbtn.IsChecked.Value;
                bodeplot.ShowSum = sumbtn.IsChecked.HasValue && sumbtn.IsChecked.Value;
                bodeplot.ShowSpeaker = includespeakerbtn.IsChecked.HasValue && includespeakerbtn.IsChecked.Value;
                bodeplot.ShowDelay = includedelaybtn.IsChecked.HasValue && includedelaybtn.IsChecked.Value;
            }
			else
			{
				for (int i = 0; i < eqfilterbank.eqcontrols.Length; i++)
				{
					eqfilterbank.eqcontrols[i].Parameter -= new RoutedEventHandler(eq_Parameter);
				}
				bodeplot.Visibility = eqfilterbank.Visibility = System.Windows.Visibility.Collapsed;
			}
		}
	}
}
