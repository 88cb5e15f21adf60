/*
 * A WPF control for editing the six EQ filters of one selected channel. It keeps three things in
 * step: the shared `globaldevicedata.channeleqarray`, the filter bank controls and the Bode plot.
 * Edits come from two places, a control's Parameter event (`eq_Parameter`) or a plot notification
 * (`BodeplotNotify`), and each path updates the array entry, writes it to the device with
 * `DeviceInterface.DeviceMessage` and then recalculates the plot curves. `OnTimer` reloads the
 * controls when its change token moves. Copy and paste marshal an `EQBANK` struct to and from raw
 * bytes held on the clipboard. Event handlers are attached when the control becomes visible and
 * detached when it is hidden.
 */
namespace DSPControllerUI
{
    using System;
    using System.IO;
    using System.Linq;
    using System.Runtime.InteropServices;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Controls.Primitives;
    using System.Windows.Input;
    using System.Windows.Media.Animation;
    using DSP;

    /// <summary>
    /// Interaction logic for Channel EQ Window
    /// </summary>
    public partial class ChannelEQWindow : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Routed commands identified by name and owned by this control type; the matching
        /// CanExecute and Executed handlers are the four public methods further down.
        /// </summary>
        public static RoutedCommand CopyEQFilterBankCommand = new RoutedCommand("CopyEQFilterBankCommand", typeof(ChannelEQWindow));
        public static RoutedCommand PasteEQFilterBankCommand = new RoutedCommand("PasteEQFilterBankCommand", typeof(ChannelEQWindow));

        public ChannelEQWindow()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Shared device model; `channeleqarray` is indexed [channel, filter], and its entries'
        /// `eq` field is passed by ref to the controls and to `DeviceMessage`, so each callee works
        /// on the stored element rather than a copy.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Last `lParam` handled by `OnTimer`; an equal value means nothing changed. It starts at
        /// 0, so a first token of 0 is also skipped.
        /// </summary>
        private int fingerprint;

        public Bodeplot bodeplot;
        public EQFilterBank eqfilterbank;

        /// <summary>
        /// Loads each filter control from the device data and builds the plot. `CalculateFilter`
        /// runs per filter first, then `CalculateFilter0` and `CalculateFilter00` for the whole
        /// channel, the same order used throughout this class. `globaldevicedata`, `bodeplot` and
        /// `eqfilterbank` must be assigned before this is called.
        /// </summary>
        public void Init()
        {
            for (int ch = 0; ch < 1; ch++)
            {
                for (int f = 0; f < 6; f++)
                {
                    // set all the filtercontrols and eqcontrols to the correct values
                    this.eqfilterbank.eqcontrols[f].SetParameter(ref globaldevicedata.channeleqarray[ch, f].eq);

                    // update bodeplot
                    bodeplot.CalculateFilter(DATATYPE.CHANNELEQ, ch, f);
                }
                bodeplot.CalculateFilter0(DATATYPE.CHANNELEQ, ch);
                bodeplot.CalculateFilter00(DATATYPE.CHANNELEQ, ch);
            }
        }

        /// <summary>
        /// These toggle handlers copy the button's checked state to the matching plot flag;
        /// `IsChecked.Value` throws if the button is ever left in the null (indeterminate) state.
        /// </summary>
        private void includespeaker_Click(object sender, RoutedEventArgs e)
        {
            this.bodeplot.ShowSpeaker = this.includespeakerbtn.IsChecked.Value;
        }

        private void includedelay_Click(object sender, RoutedEventArgs e)
        {
            this.bodeplot.ShowDelay = this.includedelaybtn.IsChecked.Value;
        }

        private void result_Click(object sender, RoutedEventArgs e)
        {
            this.bodeplot.ShowResult = this.resultbtn.IsChecked.Value;
        }

        private void sum_Click(object sender, RoutedEventArgs e)
        {
            this.bodeplot.ShowSum = this.sumbtn.IsChecked.Value;
        }

        /// <summary>
        /// Called with a change token in `lParam`; `wParam` is not read and the result is 0 in
        /// every case. The token is stored before the refresh, so the same token is never processed
        /// twice, and controls are reloaded from the shared array so values changed elsewhere show
        /// up.
        /// </summary>
        public int OnTimer(int wParam, int lParam)
        {
            if (this.fingerprint == lParam) return 0;
            this.fingerprint = lParam;

            // redraw only when there is a change
            for (int ch = 0; ch < 1; ch++)
            {
                for (int f = 0; f < 6; f++)
                {
                    // set all the eqcontrols to the correct values
                    if (ch == this.Channel)
                        this.eqfilterbank.eqcontrols[f].SetParameter(ref globaldevicedata.channeleqarray[this.Channel, f].eq);
                }
            }
            return 0;
        }


        /// <summary>
        /// Reacts to plot events for filter `ni.filterpoint` of the active channel and always
        /// returns 0. For HIGHLIGHT with `ni.b` true, the label colour comes from the channel
        /// index: for example, channel 2 picks RedLabelStyle. A channel outside 0 to 5 leaves the
        /// style unchanged, and `ni.b` false restores BlackLabelStyle.
        /// </summary>
        public int BodeplotNotify(Bodeplot.NotifyInfo ni)
        {
            switch (ni.ni)
            {
                case Bodeplot.NOFIFYINFO.HIGHLIGHT:
                    {
                        // visualize changes on bodeplot 
                        if (ni.b)
                        {
                            switch (this.channel)
                            {
                                case 0: eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)this.FindResource("GreenLabelStyle"); break;
                                case 1: eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)this.FindResource("OrangeLabelStyle"); break;
                                case 2: eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)this.FindResource("RedLabelStyle"); break;
                                case 3: eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)this.FindResource("YellowLabelStyle"); break;
                                case 4: eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)this.FindResource("LightBlueLabelStyle"); break;
                                case 5: eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)this.FindResource("MagentaLabelStyle"); break;
                            }
                        }
                        else
                            this.eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)this.FindResource("BlackLabelStyle");
                    }
                    break;

                // Reads the current frequency and gain from the shared array into the control,
                // rounding frequency to the nearest integer (999.6 + 0.5 = 1000.1, which truncates
                // to 1000). The early return on a result other than 1 also yields 0, so callers
                // see no difference from the normal exit.
                case Bodeplot.NOFIFYINFO.FREQGAIN:
                    {
                        eqfilterbank.eqcontrols[ni.filterpoint].SetFreq((int)(globaldevicedata.channeleqarray[Channel, ni.filterpoint].eq.freq + 0.5));
                        this.eqfilterbank.eqcontrols[ni.filterpoint].SetGain(globaldevicedata.channeleqarray[this.Channel, ni.filterpoint].eq.gain);
                        if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.CHANNELEQ, this.Channel, ni.filterpoint, ref globaldevicedata.channeleqarray[this.Channel, ni.filterpoint].eq) != 1) return 0;
                    }
                    break;

                // Same path for Q; here the result of the device write is not checked.
                case Bodeplot.NOFIFYINFO.QUALITY:
                    {
                        this.eqfilterbank.eqcontrols[ni.filterpoint].SetQ(globaldevicedata.channeleqarray[this.Channel, ni.filterpoint].eq.quality);
                        DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.CHANNELEQ, this.Channel, ni.filterpoint, ref globaldevicedata.channeleqarray[this.Channel, ni.filterpoint].eq);
                    }
                    break;
            }
            return 0;
        }

        /// <summary>
        /// Raised by a filter control when the user edits it. The edited struct and the plot's
        /// sample rate go to the entry's `Parameter`. Only when the device write returns 1 is the
        /// control reloaded and `Parameter` run again on the stored values. The curves are
        /// recalculated either way.
        /// </summary>
        private void eq_Parameter(object sender, RoutedEventArgs e)
        {
            var eqpe = e as EQParameterEventArgs;

            EQControl eqc = sender as EQControl;
            // The control's Tag holds its filter index as text; `int.Parse` throws if it is not
            // numeric, and a sender that is not an `EQControl` leaves `eqc` null.
            int f = int.Parse(eqc.Tag.ToString());

            globaldevicedata.channeleqarray[this.Channel, f].Parameter(bodeplot.GetSampleRate(), ref eqpe.eq);

            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.CHANNELEQ, this.Channel, f, ref globaldevicedata.channeleqarray[this.Channel, f].eq) == 1)
            {
                this.eqfilterbank.eqcontrols[f].SetParameter(ref globaldevicedata.channeleqarray[this.Channel, f].eq);

                // Get Minimum/Maximum for Q and set to UI input in Front
                globaldevicedata.channeleqarray[this.Channel, f].Parameter(this.bodeplot.GetSampleRate(), ref globaldevicedata.channeleqarray[this.Channel, f].eq);
            }

            // Rebuilds the edited filter's curve first, then the two per-channel aggregate curves
            // that depend on it, then redraws the channel's polyline.
            bodeplot.CalculateFilter(DATATYPE.CHANNELEQ, Channel, f);
            bodeplot.CalculateFilter0(DATATYPE.CHANNELEQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.CHANNELEQ, this.Channel);
            bodeplot.UpdatePolyLine0(Channel);
        }

        /// <summary>
        /// Both dB radio buttons share this handler; `Show50db` is true exactly when the 25 dB
        /// button is not checked.
        /// </summary>
        private void db_Click(object sender, RoutedEventArgs e)
        {
            this.bodeplot.Show50db = !rb25db.IsChecked.Value;
        }

        private void magnitudebtn_Click(object sender, RoutedEventArgs e)
        {
            this.bodeplot.ShowMagnitude = this.magnitudebtn.IsChecked.Value;
        }

        /// <summary>
        /// Each channel radio button carries its channel number in Tag; assigning `Channel` also
        /// reloads the bank.
        /// </summary>
        private void channel_Click(object sender, RoutedEventArgs e)
        {
            int ch = int.Parse((sender as System.Windows.Controls.RadioButton).Tag.ToString());
            this.Channel = ch;
        }

        /// <summary>
        /// Sets the plot's active channel to `c` but reloads the controls from `this.Channel`; when
        /// called from the `Channel` setter the two are equal, because the field is assigned first.
        /// </summary>
        public void BringEQBankToForeground(int c)
        {
            bodeplot.ActiveChannel = c;

            for (int f = 0; f < 6; f++)
            {
                // set all the eqcontrols to the correct values
                this.eqfilterbank.eqcontrols[f].SetParameter(ref globaldevicedata.channeleqarray[this.Channel, f].eq);
            }
        }

        /// <summary>
        /// The dialog defaults to No, and any answer other than Yes aborts. Shelving and OFF
        /// filters keep their type with gain set to 0. Any other type becomes PEQ with gain 0. Each
        /// filter is then recalculated, shown, plotted and written to the device, with write
        /// results not checked. The aggregate curves are rebuilt once after the loop.
        /// </summary>
        private void eqflat_Click(object sender, RoutedEventArgs e)
        {
            if (MessageBox.Show("All Filter will be reset!\nDo you want to continue?", "Flatten EQ", MessageBoxButton.YesNo, MessageBoxImage.Exclamation,
                MessageBoxResult.No) != MessageBoxResult.Yes)
                return;

            for (int f = 0; f < 6; f++)
            {
                // flatten filters when reasonable
                if (globaldevicedata.channeleqarray[this.Channel, f].eq.type == FILTERTYPES.LOSHELV ||
                    globaldevicedata.channeleqarray[this.Channel, f].eq.type == FILTERTYPES.HISHELV ||
                    globaldevicedata.channeleqarray[this.Channel, f].eq.type == FILTERTYPES.OFF)
                    // don't change type
                    globaldevicedata.channeleqarray[this.Channel, f].eq.gain = 0.0f;
                else
                {
                    // change type
                    globaldevicedata.channeleqarray[this.Channel, f].eq.type = FILTERTYPES.PEQ;
                    globaldevicedata.channeleqarray[this.Channel, f].eq.gain = 0.0f;
                }
                globaldevicedata.channeleqarray[this.Channel, f].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.channeleqarray[this.Channel, f].eq);

                // set all the eqcontrols to the correct values
                this.eqfilterbank.eqcontrols[f].SetParameter(ref globaldevicedata.channeleqarray[this.Channel, f].eq);

                // update bodeplot
                this.bodeplot.CalculateFilter(DATATYPE.CHANNELEQ, Channel, f);

                // transfer gains
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.CHANNELEQ, this.Channel, f, ref globaldevicedata.channeleqarray[this.Channel, f].eq);
            }

            // update the sum and the result
            bodeplot.CalculateFilter0(DATATYPE.CHANNELEQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.CHANNELEQ, this.Channel);
            this.bodeplot.UpdatePolyLine0(this.Channel);
        }

        /// <summary>
        /// The setter stores the value before calling `BringEQBankToForeground`, which reads
        /// `this.Channel`; swapping the two lines would load the previous channel's filters.
        /// Setting the same value again still reloads the bank.
        /// </summary>
        public int Channel
        {
            get
            {
                return this.channel;
            }
            set
            {
                this.channel = value;
                BringEQBankToForeground(value);
            }
        }
        private int channel;

        /// <summary>
        /// Copy is offered at all times.
        /// </summary>
        public void CopyEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        /// <summary>
        /// Paste is enabled only while the clipboard holds data under "CHANNELEQFILTERBANK", the
        /// format name `copyeqbank_Click` writes.
        /// </summary>
        public void PasteEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = Clipboard.ContainsData("CHANNELEQFILTERBANK");
        }

        /// <summary>
        /// Marking the event handled stops the command from routing further up the tree.
        /// </summary>
        public void PasteEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// The target channel comes from the menu item's Tag, and a missing clipboard entry returns
        /// at once. The code reads exactly `Marshal.SizeOf(EQBANK)` bytes into an unmanaged block
        /// and converts it back into a struct. Controls refresh only when the target is the visible
        /// `Channel`, but the plot and device are updated for any channel.
        /// </summary>
        private void pasteeqbank_Click(object sender, RoutedEventArgs e)
        {
            var menuitem = sender as MenuItem;
            int ch = int.Parse(menuitem.Tag.ToString());
            var eqbank = (MemoryStream)Clipboard.GetData("CHANNELEQFILTERBANK");
            if (eqbank == null)
                return;

            EQBANK eqb = new EQBANK();
            int sizeOfEQBANK = Marshal.SizeOf(eqb);
            byte[] buf = new byte[sizeOfEQBANK];
            eqbank.Read(buf, 0, sizeOfEQBANK);
            IntPtr V = Marshal.AllocHGlobal(sizeOfEQBANK);
            Marshal.Copy(buf, 0, V, sizeOfEQBANK);
            eqb = (EQBANK)Marshal.PtrToStructure(V, typeof(EQBANK));
            Marshal.FreeHGlobal(V);

            // `nrofeq` is capped at the six filters per channel; a zero or negative count makes
            // the loop below do nothing.
            if (eqb.nrofeq > 6)
                eqb.nrofeq = 6;

            for (int f = 0; f < eqb.nrofeq; f++)
            {
                this.globaldevicedata.channeleqarray[ch, f].Parameter(this.bodeplot.GetSampleRate(), ref eqb.eqs[f]);

                // set all the eqcontrols to the correct values
                if (Channel == ch)
                    this.eqfilterbank.eqcontrols[f].SetParameter(ref globaldevicedata.channeleqarray[ch, f].eq);

                // update bodeplot
                bodeplot.CalculateFilter(DATATYPE.CHANNELEQ, ch, f);

                // transfer gains
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.CHANNELEQ, ch, f, ref globaldevicedata.channeleqarray[ch, f].eq);
            }
            bodeplot.CalculateFilter0(DATATYPE.CHANNELEQ, ch);
            bodeplot.CalculateFilter00(DATATYPE.CHANNELEQ, ch);
            bodeplot.UpdatePolyLine0(ch);
        }

        /// <summary>
        /// Serialises the six filters of the Tag's channel. `eqs` is allocated with 10 entries, but
        /// only the first six are filled and `nrofeq` = 6 tells the reader how many are valid. The
        /// struct is copied to unmanaged memory, then to a byte array, then into a `MemoryStream`
        /// put on the clipboard; the finally block frees the unmanaged block even if the clipboard
        /// call throws.
        /// </summary>
        private void copyeqbank_Click(object sender, RoutedEventArgs e)
        {
            var menuitem = sender as MenuItem;
            int ch = int.Parse(menuitem.Tag.ToString());

            // copy parameter
            EQBANK eqb = new EQBANK();
            eqb.eqs = new EQPARAMETER[10];

            int sizeOfEQBANK = Marshal.SizeOf(eqb);

            eqb.nrofeq = 6;
            for (int f = 0; f < 6; f++)
                eqb.eqs[f] = this.globaldevicedata.channeleqarray[ch, f].eq;

            byte[] buf = new byte[sizeOfEQBANK];
            var eqbank = new MemoryStream(sizeOfEQBANK);

            IntPtr V = Marshal.AllocHGlobal(sizeOfEQBANK);
            try
            {
                Marshal.StructureToPtr(eqb, V, true);
                Marshal.Copy(V, buf, 0, sizeOfEQBANK);
                eqbank.Write(buf, 0, sizeOfEQBANK);
                Clipboard.SetData("CHANNELEQFILTERBANK", eqbank);
            }
            finally
            {
                Marshal.FreeHGlobal(V);
            }

        }

        /// <summary>
        /// Nothing is wired until `eqfilterbank` is assigned. Subscribing on each show and
        /// unsubscribing on each hide keeps one `eq_Parameter` handler per control, since `-=` with
        /// a new delegate matches by target and method. The Contains check stops "Allpass" being
        /// added again on repeated shows.
        /// </summary>
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (this.eqfilterbank == null) return;

            if ((bool)e.NewValue)
            {
                for (int f = 0; f < this.eqfilterbank.eqcontrols.Length; f++)
                {
                    this.eqfilterbank.eqcontrols[f].Parameter += new RoutedEventHandler(eq_Parameter);
                    if (!this.eqfilterbank.eqcontrols[f].eqfilter.Items.Contains("Allpass"))
                        this.eqfilterbank.eqcontrols[f].eqfilter.Items.Add("Allpass");
                    this.eqfilterbank.eqcontrols[f].Format = "CHANNELEQ";
                }
                // The bank width fits six controls plus spacing: a control width of 120 and left
                // margin of 10 give 6 × 130 = 780.
                this.eqfilterbank.Width = 6 * (this.eqfilterbank.eqcontrols[0].Width + this.eqfilterbank.eqcontrols[1].Margin.Left);

                // show the plot and the filter bank
                this.bodeplot.Visibility = this.eqfilterbank.Visibility = Visibility.Visible;
                this.bodeplot.Format = DATATYPE.CHANNELEQ;
                this.bodeplot.ActiveChannel = this.Channel;

                // sync the buttons with the plot settings
                this.rb25db.IsChecked = !this.bodeplot.Show50db;
                this.rb50db.IsChecked = this.bodeplot.Show50db;
                this.magnitudebtn.IsChecked = this.bodeplot.ShowMagnitude;
                this.phasebtn.IsChecked = !this.bodeplot.ShowMagnitude;
                this.resultbtn.IsChecked = this.bodeplot.ShowResult;
                this.sumbtn.IsChecked = this.bodeplot.ShowSum;
                this.includespeakerbtn.IsChecked = this.bodeplot.ShowSpeaker;
                this.includedelaybtn.IsChecked = this.bodeplot.ShowDelay;
                return;
            }

            // Hiding detaches the handlers and hides both views; the plot flags stay as they are.
            for (int f = 0; f < this.eqfilterbank.eqcontrols.Length; f++)
                this.eqfilterbank.eqcontrols[f].Parameter -= new RoutedEventHandler(eq_Parameter);

            this.bodeplot.Visibility = this.eqfilterbank.Visibility = Visibility.Hidden;
        }
    }
}
