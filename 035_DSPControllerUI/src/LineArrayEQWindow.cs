/*
 * A WPF user control for editing the five line-array EQ filters of one output channel at a time,
 * keeping the shared device data, the filter-bank controls, the Bode plot and the hardware in
 * step. Edits from either the filter controls or plot drags update the shared per-channel,
 * per-filter array first, then push the result to the device through DeviceInterface.DeviceMessage
 * and redraw the curves. The host must assign globaldevicedata, bodeplot and eqfilterbank before
 * Init or any handler runs. Visibility changes attach and detach the filter-control handlers, and
 * copy/paste moves a whole bank through the clipboard as a marshalled DSP.EQBANK.
 */
namespace DSPControllerUI
{
    using System;
    using System.Runtime.InteropServices;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Controls.Primitives;
    using System.Windows.Input;
    using System.Windows.Markup;

    /// <summary>
    /// Interaction logic for LineArrayEQWindow.xaml
    /// </summary>
    public partial class LineArrayEQWindow : UserControl
    {        
        /// <summary>
        /// Registered against this control type; CanExecute always allows copying, and its Executed
        /// handler does nothing, so the copy work happens in copyeqbank_Click.
        /// </summary>
        public static RoutedCommand CopyEQFilterBankCommand = new RoutedCommand("CopyEQFilterBankCommand", typeof(LineArrayEQWindow));
        
        /// <summary>
        /// Its CanExecute handler enables it only while the clipboard holds "LINEARRAYEQFILTERBANK"
        /// data; the actual paste happens in pasteeqbank_Click.
        /// </summary>
        public static RoutedCommand PasteEQFilterBankCommand = new RoutedCommand("PasteEQFilterBankCommand", typeof(LineArrayEQWindow));

        /// <summary>
        /// Shared device state, indexed as linearrayeqarray[channel, filter] with filter 0 to 4,
        /// plus the device handle hdev used for every write.
        /// </summary>
        public DEVICE globaldevicedata;

        /// <summary>
        /// Last lParam seen by OnTimer; because it starts at 0, a first call with lParam 0 is
        /// treated as already seen and refreshes nothing.
        /// </summary>
        private int fingerprint = 0;
            
        public Bodeplot bodeplot;

        public EQFilterBank eqfilterbank;
        /// <summary>
        /// Backing field for Channel; BodeplotNotify reads it directly to pick the highlight
        /// colour.
        /// </summary>
        int channel = 0;

        public LineArrayEQWindow()
	    {
            InitializeComponent();
        }
        /// <summary>
        /// Loads only channel 0 (the outer loop runs once), pushing each of its five filters into
        /// the controls and computing each filter curve before the channel's combined curves.
        /// </summary>
        public void Init()
        {
            for (int c = 0; c < 1; c++)
            {
                for (int f = 0; f < 5; f++)
                {
                    eqfilterbank.eqcontrols[f].SetParameter(
                        ref globaldevicedata.linearrayeqarray[c, f].eq);
                    bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, c, f);
                }
                // The combined curves are computed after the loop because they depend on all five
                // per-filter curves being current.
                bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, c);
                bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, c);
            }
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


        /// <summary>
        /// Refreshes the five controls from the shared data for the active channel only, and only
        /// when lParam differs from the previous call; the outer loop runs exactly once, for
        /// Channel, and always returns 0.
        /// </summary>
        public int OnTimer(Int32 wParam, Int32 lParam)
        {

            if (fingerprint == lParam)
            {
                return 0;
            }
            fingerprint = lParam;
            for (int c = this.Channel; c <= this.Channel; c++)
            {
                for (int f = 0; f < 5; f++)
                {
                    if (c == this.Channel)
                    {
                        eqfilterbank.eqcontrols[f].SetParameter(ref 
                            globaldevicedata.linearrayeqarray[this.Channel, f].eq);
                    }
                }
            }
            return 0;
        }
        
        /// <summary>
        /// Reacts to Bode plot events for one filter point (ni.filterpoint, expected 0 to 4):
        /// highlighting restyles that filter's label, and drags copy the already-updated shared
        /// values into the control and write them to the device.
        /// </summary>
        public int BodeplotNotify(Bodeplot.NotifyInfo ni)
        {
            switch (ni.ni)
            {
                case Bodeplot.NOFIFYINFO.HIGHLIGHT:
                    // When highlighting, the label colour follows the channel index 0 to 5; any
                    // other channel value leaves the style unchanged but still returns 0 without
                    // falling through to the black style.
                    if (ni.b == true)
                    {
                        switch (channel)
                        {
                            case 0:
                                eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style =
                                    (Style)this.FindResource("GreenLabelStyle");
                                break;
                            case 1:
                                eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style =
                                    (Style)this.FindResource("OrangeLabelStyle");
                                break;
                            case 2:
                                eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style =
                                    (Style)this.FindResource("RedLabelStyle");
                                break;
                            case 3:
                                eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style =
                                    (Style)this.FindResource("YellowLabelStyle");
                                break;
                            case 4:
                                eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style =
                                    (Style)this.FindResource("LightBlueLabelStyle");
                                break;
                            case 5:
                                eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style =
                                    (Style)this.FindResource("MagentaLabelStyle");
                                break;
                        }
                        return 0;
                    }
                    // Reached only when ni.b is false, so un-highlighting always restores the
                    // black style regardless of channel.
                    eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style =
                        (Style)this.FindResource("BlackLabelStyle");
                    break;
                case Bodeplot.NOFIFYINFO.FREQGAIN:
                    // The stored frequency is rounded to the nearest integer for display, e.g.
                    // 999.6 + 0.5 = 1000.1, truncated to 1000.
                    eqfilterbank.eqcontrols[ni.filterpoint].SetFreq((int)(globaldevicedata.linearrayeqarray[this.Channel, ni.filterpoint].eq.freq + 0.5));
                    eqfilterbank.eqcontrols[ni.filterpoint].SetGain(globaldevicedata.linearrayeqarray[this.Channel, ni.filterpoint].eq.gain);
                    // The write's result is compared with 1, but nothing is done either way here,
                    // unlike eq_Parameter.
                    if (DeviceInterface.DeviceMessage(globaldevicedata.hdev,
                                REQUESTTYPE.WRITE,
                                DATATYPE.LINEARRAYEQ,
                                this.Channel,
                                ni.filterpoint,
                                ref globaldevicedata.linearrayeqarray[this.Channel, ni.filterpoint].eq
                                ) == 1)
                    {
                    }
                    break;
                case Bodeplot.NOFIFYINFO.QUALITY:
                    // A quality change updates only the Q display before writing the whole filter
                    // record to the device.
                    eqfilterbank.eqcontrols[ni.filterpoint].SetQ(globaldevicedata.linearrayeqarray[this.Channel, ni.filterpoint].eq.quality);
                    DeviceInterface.DeviceMessage(globaldevicedata.hdev,
                                REQUESTTYPE.WRITE,
                                DATATYPE.LINEARRAYEQ,
                                this.Channel, 
                                ni.filterpoint,
                                ref globaldevicedata.linearrayeqarray[this.Channel, ni.filterpoint].eq
                                );
                    break;
            }
            return 0;
        }
        /// <summary>
        /// Handles an edit from one filter control: the control's Tag gives the filter index, the
        /// new values are applied to the active channel's shared filter using the plot's sample
        /// rate, sent to the device, then the control and all curves are refreshed from the stored
        /// result.
        /// </summary>
        private void eq_Parameter(object sender, RoutedEventArgs e)
        {
            EQParameterEventArgs eqparameterargs = e as EQParameterEventArgs;
            EQControl eq = sender as EQControl;

            // Throws if the Tag is missing or not an integer, so each EQControl needs a numeric
            // Tag matching its position in eqcontrols.
            int i = Int32.Parse(eq.Tag.ToString());
 
            globaldevicedata.linearrayeqarray[this.Channel, i].Parameter(bodeplot.GetSampleRate(), ref eqparameterargs.eq);

            // When the write returns 1, Parameter is rerun on the stored record itself so the
            // derived filter state is recomputed from whatever the call left in eq, which is
            // passed by ref.
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev,
                REQUESTTYPE.WRITE,
                DATATYPE.LINEARRAYEQ, 
                this.Channel, 
                i,
                ref globaldevicedata.linearrayeqarray[this.Channel, i].eq) == 1)
            {
                globaldevicedata.linearrayeqarray[this.Channel, i].Parameter(bodeplot.GetSampleRate(), 
                    ref globaldevicedata.linearrayeqarray[this.Channel, i].eq);
            }

            // The control is reloaded from the stored record rather than the event args, so it
            // shows the values as they ended up after the device call.
            eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.linearrayeqarray[this.Channel, i].eq);
            bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, this.Channel, i);
            bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, this.Channel);
            bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, this.Channel);
            // Order matters: the single filter curve, then the channel's combined curves, then the
            // displayed line that is built from them.
            bodeplot.UpdatePolyLine0(this.Channel);
        }

        private void db_Click(object sender, RoutedEventArgs e)
        {
            // The two radio buttons share this handler; the 50 dB range is on whenever the 25 dB
            // button is not checked.
            bodeplot.Show50db = !rb25db.IsChecked.Value;
        }

        private void magnitudebtn_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowMagnitude = magnitudebtn.IsChecked.Value;
        }

        /// <summary>
        /// Each channel radio button carries its channel number in Tag; setting Channel also
        /// switches the plot and reloads the controls.
        /// </summary>
        private void channel_Click(object sender, RoutedEventArgs e)
        {
            RadioButton activechannelbtn = sender as RadioButton;
            int c = Int32.Parse(activechannelbtn.Tag.ToString());
            this.Channel = c;
        }

        /// <summary>
        /// Setting the channel does not redraw curves; it only changes the plot's active channel
        /// and refreshes the five controls.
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
        /// <summary>
        /// The parameter c goes to the plot, but the controls are filled from this.Channel, so both
        /// agree only when called with the current channel, as the Channel setter does.
        /// </summary>
        public void BringEQBankToForeground(int c)
        {
            bodeplot.ActiveChannel = c;
            for (int f = 0; f < 5; f++)
            {
                eqfilterbank.eqcontrols[f].SetParameter(ref 
                globaldevicedata.linearrayeqarray[this.Channel, f].eq);
            }
        }
        /// <summary>
        /// After a Yes confirmation, zeroes the gain of all five filters in the active channel;
        /// shelving and blank filters keep their type, every other type becomes a peaking EQ.
        /// </summary>
        void eqflat_Click(object sender, RoutedEventArgs e)
        {
            if (MessageBox.Show("All Filter will be reset!\nDo you want to continue?", "Flatten EQ", MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No)
                == MessageBoxResult.No)
            {
                return;
            }
            for (int c = 0; c < 5; c++)
            {

                if (globaldevicedata.linearrayeqarray[Channel, c].eq.type == DSP.FILTERTYPES.LOSHELV ||
                    globaldevicedata.linearrayeqarray[Channel, c].eq.type == DSP.FILTERTYPES.HISHELV ||
                    globaldevicedata.linearrayeqarray[Channel, c].eq.type == DSP.FILTERTYPES.BLANK)
                {
                    globaldevicedata.linearrayeqarray[Channel, c].eq.gain = 0;
                }
                else
                {
                    globaldevicedata.linearrayeqarray[Channel, c].eq.type = DSP.FILTERTYPES.PEQ;
                    globaldevicedata.linearrayeqarray[Channel, c].eq.gain = 0;
                }
                // Parameter is rerun after the change so the filter's derived state matches the
                // new type and gain before it is shown, plotted and written.
                globaldevicedata.linearrayeqarray[Channel, c].Parameter(this.bodeplot.GetSampleRate(), ref globaldevicedata.linearrayeqarray[Channel, c].eq);
                eqfilterbank.eqcontrols[c].SetParameter(ref globaldevicedata.linearrayeqarray[Channel, c].eq);
                bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, Channel, c);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev,
                            REQUESTTYPE.WRITE,
                            DATATYPE.LINEARRAYEQ,
                            Channel,
                            c,
                            ref globaldevicedata.linearrayeqarray[Channel, c].eq);

            }
            // Combined curves are redrawn once, after every filter has been reset.
            bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, Channel);
            bodeplot.UpdatePolyLine0(Channel);

        }
        /// <summary>
        /// Always true, so the copy command is never disabled.
        /// </summary>
        public void CopyEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }



        public void PasteEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Checked against the same format name that copyeqbank_Click writes.
            e.CanExecute = Clipboard.ContainsData("LINEARRAYEQFILTERBANK");
        }

        public void PasteEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// Pastes a bank into the channel given by the menu item's Tag, which may differ from the
        /// active channel; every pasted filter is stored, plotted and written, but the controls
        /// update only when that channel is showing.
        /// </summary>
        private void pasteeqbank_Click(object sender, RoutedEventArgs e)
        {
            MenuItem source = sender as MenuItem;
            int c = Int32.Parse(source.Tag.ToString());
            DSP.EQBANK eqbank = new DSP.EQBANK();
            // The clipboard object is cast straight to MemoryStream, and exactly
            // Marshal.SizeOf(DSP.EQBANK) bytes are read from it at its current position.
            System.IO.MemoryStream memoryStream = (System.IO.MemoryStream)Clipboard.GetData("LINEARRAYEQFILTERBANK");
            int eqbanksize = Marshal.SizeOf(eqbank);
            byte[] bytearray = new byte[eqbanksize];
            memoryStream.Read(bytearray, 0, eqbanksize);
            // The bytes are staged in unmanaged memory so PtrToStructure can rebuild the struct
            // with its marshalled layout; the buffer is freed right after.
            IntPtr i = Marshal.AllocHGlobal(eqbanksize);
            Marshal.Copy(bytearray, 0, i, eqbanksize);
            eqbank = (DSP.EQBANK)Marshal.PtrToStructure(i, typeof(DSP.EQBANK));
            Marshal.FreeHGlobal(i);
            // The stored count is clamped to the five filters this window has, e.g. a bank
            // claiming 8 filters pastes only filters 0 to 4.
            if (eqbank.nrofeq > 5)
            {
                eqbank.nrofeq = 5;
            }
            for (int f = 0; f < eqbank.nrofeq; f++)
            {
                // Parameter applies each pasted filter through the current sample rate rather than
                // copying the record as is.
                globaldevicedata.linearrayeqarray[c, f].Parameter(bodeplot.GetSampleRate(), ref eqbank.eqs[f]);
                if (Channel == c)
                {
                    eqfilterbank.eqcontrols[f].SetParameter(ref globaldevicedata.linearrayeqarray[c, f].eq);
                }
                bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, c, f);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev,
                            REQUESTTYPE.WRITE,
                            DATATYPE.LINEARRAYEQ,
                            c,
                            f,
                            ref globaldevicedata.linearrayeqarray[c, f].eq);

            }
            bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, c);
            bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, c);
            bodeplot.UpdatePolyLine0(c);
        }

        /// <summary>
        /// Serialises the five filters of the channel in the menu item's Tag into a DSP.EQBANK,
        /// then copies its marshalled bytes into a MemoryStream placed on the clipboard under
        /// "LINEARRAYEQFILTERBANK".
        /// </summary>
        private void copyeqbank_Click(object sender, RoutedEventArgs e)
        {
            MenuItem source = sender as MenuItem;
            int c = Int32.Parse(source.Tag.ToString());
            DSP.EQBANK eqbank = new DSP.EQBANK();
            // The eqs array gets 10 entries before SizeOf is taken; only the first five are filled
            // from the channel and the rest stay default.
            eqbank.eqs = new DSP.EQPARAMETER[10];
            int eqbanksize = Marshal.SizeOf(eqbank);
            eqbank.nrofeq = 5;
            int i;
            for (i = 0; i < eqbank.nrofeq; i++)
            {
                eqbank.eqs[i] = globaldevicedata.linearrayeqarray[c, i].eq;
            }
            byte[] bytearray = new byte[eqbanksize];
            System.IO.MemoryStream memoryStream = new System.IO.MemoryStream(eqbanksize);
            IntPtr infoCommonPtr = Marshal.AllocHGlobal(eqbanksize);
            // The struct is marshalled into unmanaged memory and copied back out as bytes, giving
            // the same layout pasteeqbank_Click reads with PtrToStructure.
            Marshal.StructureToPtr(eqbank, infoCommonPtr, true);
            Marshal.Copy(infoCommonPtr, bytearray, 0, eqbanksize);
            memoryStream.Write(bytearray, 0, eqbanksize);
            Clipboard.SetData("LINEARRAYEQFILTERBANK", memoryStream);
            Marshal.FreeHGlobal(infoCommonPtr);

        }

        /// <summary>
        /// Attaches the filter-control edit handlers and takes over the shared plot when the
        /// control becomes visible, and detaches them and collapses the bank and plot when it is
        /// hidden; returns early if the filter bank has not been assigned yet.
        /// </summary>
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (this.eqfilterbank == null)
            {
                return;
            }
            if ((bool)e.NewValue == true)
            {
                int channel;

                // The loop variable is named channel but walks filter controls, shadowing the
                // channel field inside this method.
                for (channel = 0; channel < this.eqfilterbank.eqcontrols.Length; channel++)
                {
                    // Each show adds a handler and each hide removes an equal delegate, so
                    // repeated show/hide cycles do not stack duplicate handlers.
                    this.eqfilterbank.eqcontrols[channel].Parameter +=
                        new RoutedEventHandler(this.eq_Parameter);
                    // Adds the "Allpass" choice only once, however often the control is shown.
                    if (!this.eqfilterbank.eqcontrols[channel].eqfilter.Items.Contains("Allpass"))
                    {
                        this.eqfilterbank.eqcontrols[channel].eqfilter.Items.Add("Allpass");
                    }
                    this.eqfilterbank.eqcontrols[channel].Format = "LINEARRAYEQ";
                }
                // Sizes the bank for five controls, e.g. width 80 plus left margin 4 gives (80 +
                // 4) * 5 = 420.
                this.eqfilterbank.Width = (this.eqfilterbank.eqcontrols[0].Width + 
                    this.eqfilterbank.eqcontrols[1].Margin.Left) * 5;
                this.eqfilterbank.Visibility = this.bodeplot.Visibility = System.Windows.Visibility.Visible;
                // The plot is switched to line-array EQ data and this window's channel before the
                // toggle buttons are synced from its current display settings.
                this.bodeplot.Format = DATATYPE.LINEARRAYEQ;
                this.bodeplot.ActiveChannel = this.Channel;
                this.rb25db.IsChecked = !this.bodeplot.Show50db;
                this.rb50db.IsChecked = this.bodeplot.Show50db;
                this.magnitudebtn.IsChecked = this.bodeplot.ShowMagnitude;
                this.phasebtn.IsChecked = !this.bodeplot.ShowMagnitude;
                this.resultbtn.IsChecked = this.bodeplot.ShowResult;
                this.sumbtn.IsChecked = this.bodeplot.ShowSum;
                this.includespeakerbtn.IsChecked = this.bodeplot.ShowSpeaker;
                this.includedelaybtn.IsChecked = this.bodeplot.ShowDelay;
            }
            else
            {
                int channel;

                for (channel = 0; channel < this.eqfilterbank.eqcontrols.Length; channel++)
                {
                    this.eqfilterbank.eqcontrols[channel].Parameter -=
                        new RoutedEventHandler(this.eq_Parameter);
                }
                this.eqfilterbank.Visibility = this.bodeplot.Visibility = System.Windows.Visibility.Collapsed;
            }
        }

	}
}
