/*
 * Edits a six-band equaliser for each of six output channels, keeping three things in step: the
 * values in globaldevicedata.channeleqarray, the band controls in eqfilterbank and the curves in
 * bodeplot. Globaldevicedata, bodeplot and eqfilterbank must be assigned before Init or any
 * handler runs. Edits made in a band control arrive through eq_Parameter, and drags on the plot
 * arrive through BodeplotNotify. Both write the changed band to the device with
 * DeviceInterface.DeviceMessage and refresh whichever side did not make the change. The Channel
 * property picks the channel the controls show. A whole channel's bank can be copied and pasted
 * through the clipboard as the marshalled bytes of a DSP.EQBANK.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for ChannelEQWindow.xaml
    /// </summary>
    public partial class ChannelEQWindow : UserControl
    {
        /// <summary>
        /// Copy is always enabled by its CanExecute handler, while paste is enabled only when the
        /// clipboard holds the "CHANNELEQFILTERBANK" format written by copyeqbank_Click.
        /// </summary>
        public static RoutedCommand CopyEQFilterBankCommand = new RoutedCommand("CopyEQFilterBankCommand", typeof(ChannelEQWindow));
        public static RoutedCommand PasteEQFilterBankCommand = new RoutedCommand("PasteEQFilterBankCommand", typeof(ChannelEQWindow));

        /// <summary>
        /// Channeleqarray is indexed [channel, band], and every loop here covers 6 by 6; hdev is
        /// passed with each device write.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Last lParam seen by OnTimer; a repeated value makes OnTimer return without touching the
        /// controls.
        /// </summary>
        private int fingerprint;
        public Bodeplot bodeplot;
        public EQFilterBank eqfilterbank;
        /// <summary>
        /// Filled in the constructor so that index 0 holds out1 and index 5 holds out6.
        /// </summary>
        public RadioButton[] outp = new RadioButton[6];
        /// <summary>
        /// Backing field for Channel; BodeplotNotify reads it directly to choose the highlight
        /// colour.
        /// </summary>
        private int channel;

        //---------------------------------------------------------------------------------

        public ChannelEQWindow()
        {
            // Must run before the array is filled, because out1 to out6 are created here and would
            // still be null before it.
            InitializeComponent();
            outp[0] = out1;
            outp[1] = out2;
            outp[2] = out3;
            outp[3] = out4;
            outp[4] = out5;
            outp[5] = out6;
        }

        //---------------------------------------------------------------------------------

        public void Init()
        {
            // Every channel's curves are built at start-up, not just the visible one. The bank
            // controls are loaded for each channel in turn, then reloaded from the current
            // channel so the screen matches Channel.
            for (int ch = 0; ch < 6; ch++)
            {
                // The curve for each band is calculated first, and the two channel-wide
                // calculations follow once all six bands of that channel are done; eq_Parameter,
                // eqflat_Click and pasteeqbank_Click keep the same order.
                for (int i = 0; i < 6; i++)
                {
                    eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.channeleqarray[ch, i].eq);
                    bodeplot.CalculateFilter(DATATYPE.CHANNELEQ, ch, i);
                }
                bodeplot.CalculateFilter0(DATATYPE.CHANNELEQ, ch);
                bodeplot.CalculateFilter00(DATATYPE.CHANNELEQ, ch);
            }
            for (int i = 0; i < 6; i++)
            {
                eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.channeleqarray[Channel, i].eq);
            }
        }

        /// <summary>
        /// These toggle handlers copy the check state into the plot's display flags; the explicit
        /// bool cast expects a two-state button with a non-null IsChecked.
        /// </summary>
        private void includespeaker_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowSpeaker = (bool)(includespeakerbtn.IsChecked);
        }

        private void includedelay_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowDelay = (bool)(includedelaybtn.IsChecked);
        }

        private void result_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowResult = (bool)(resultbtn.IsChecked);
        }

        private void sum_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowSum = (bool)(sumbtn.IsChecked);
        }

        //------------------------------------------------------------------------------------

        public int OnTimer(int wParam, int lParam)
        {
            // The lParam value serves as a change marker: the same value twice in a row returns 0
            // at once, and a new value is stored and triggers a reload.
            if (this.fingerprint == lParam)
            {
                return 0;
            }
            fingerprint = lParam;

            // Only the pass where out44 equals Channel does any work, so the net effect is one
            // reload of the six bands of the visible channel from channeleqarray.
            for (int out44 = 0; out44 < 6; out44++)
            {
                for (int j=0;j<6;j++)
                {
                    if (out44 == Channel) 
                    {
                        eqfilterbank.eqcontrols[j].SetParameter(ref globaldevicedata.channeleqarray[Channel, j].eq);
                    }
                }
            }
            return 0;
        }

        public int BodeplotNotify(Bodeplot.NotifyInfo ni)
        {
            switch (ni.ni)
            {
                // With ni.b set, the label of band ni.filterpoint takes the colour for the current
                // channel, from green for 0 through magenta for 5; any other channel value leaves
                // the style as it was. With ni.b clear, the label goes back to black.
                case Bodeplot.NOFIFYINFO.HIGHLIGHT:
                    if(ni.b)
                    {
                        switch (channel)
                        {
                            case 0:
                                eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("GreenLabelStyle");
                                break;
                            case 1:
                                eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("OrangeLabelStyle");
                                break;
                            case 2:
                                eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("RedLabelStyle");
                                break;
                            case 3:
                                eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("YellowLabelStyle");
                                break;
                            case 4:
                                eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("LightBlueLabelStyle");
                                break;
                            case 5:
                                eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("MagentaLabelStyle");
                                break;
                        }
                    }
                    else
                    {
                        eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("BlackLabelStyle");
                    }
                    break;
                case Bodeplot.NOFIFYINFO.FREQGAIN:
                    // The values are read back from channeleqarray for the current channel, so the
                    // controls show what the plot left there. Frequency is rounded to the nearest
                    // whole number by adding 0.5 and truncating: 999.6 shows as 1000 and 999.4 as
                    // 999.
                    eqfilterbank.eqcontrols[ni.filterpoint].SetFreq((int)(globaldevicedata.channeleqarray[Channel, ni.filterpoint].eq.freq + 0.5));
                    eqfilterbank.eqcontrols[ni.filterpoint].SetGain(globaldevicedata.channeleqarray[Channel, ni.filterpoint].eq.gain);
                    DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.CHANNELEQ, Channel, ni.filterpoint, ref globaldevicedata.channeleqarray[Channel, ni.filterpoint].eq);
                    break;
                case Bodeplot.NOFIFYINFO.QUALITY:
                    // Only Q is refreshed in the control, but the whole band is still written to
                    // the device.
                    eqfilterbank.eqcontrols[ni.filterpoint].SetQ(globaldevicedata.channeleqarray[Channel, ni.filterpoint].eq.quality);
                    DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.CHANNELEQ, Channel, ni.filterpoint, ref globaldevicedata.channeleqarray[Channel, ni.filterpoint].eq);
                    break;
            }
            return 0;
        }

        void eq_Parameter(object sender, RoutedEventArgs e)
        {
            // The control's Tag holds its band index as text, and parsing that text to a number
            // selects the band in channeleqarray.
            EQParameterEventArgs ea = (EQParameterEventArgs)e;
            EQControl ctrl = (EQControl)sender;
            int index = int.Parse(ctrl.Tag.ToString());

            // The edited values are applied to the current channel's band using the plot's sample
            // rate before anything is sent to the device.
            globaldevicedata.channeleqarray[Channel, index].Parameter(bodeplot.GetSampleRate(), ref ea.eq);
            // When the write returns 1, the control is reloaded from the stored band and Parameter
            // is applied again to those stored values; with any other return the control keeps
            // what the user typed.
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.CHANNELEQ, Channel, index, ref globaldevicedata.channeleqarray[Channel, index].eq) == 1)
            {
                eqfilterbank.eqcontrols[index].SetParameter(ref globaldevicedata.channeleqarray[Channel, index].eq);
                globaldevicedata.channeleqarray[Channel, index].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.channeleqarray[Channel, index].eq);
            }
            // The plot is recalculated whatever the write returned, and UpdatePolyLine0 follows
            // the three calculations so it redraws the channel with fresh values.
            bodeplot.CalculateFilter(DATATYPE.CHANNELEQ, Channel, index);
            bodeplot.CalculateFilter0(DATATYPE.CHANNELEQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.CHANNELEQ, Channel);
            bodeplot.UpdatePolyLine0(Channel);
        }

        private void db_Click(object sender, RoutedEventArgs e)
        {
            // Any state other than rb25db checked selects the 50 dB scale.
            bodeplot.Show50db = !(bool)(rb25db.IsChecked);
        }

        private void magnitudebtn_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowMagnitude = (bool)(magnitudebtn.IsChecked);
        }

        private void channel_Click(object sender, RoutedEventArgs e)
        {
            RadioButton rb=sender as RadioButton;
            // The button's Tag holds the channel number; assigning Channel runs
            // BringEQBankToForeground through the setter.
            int ch=int.Parse(rb.Tag.ToString());
            this.Channel = ch;
        }

        /// <summary>
        /// The plot takes c as its active channel, but the controls load from Channel; they agree
        /// because the Channel setter stores the field before calling this.
        /// </summary>
        public void BringEQBankToForeground(int c)
        {
            bodeplot.ActiveChannel = c;

            for (int i = 0; i < 6; i++)
            {
               eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.channeleqarray[Channel, i].eq);
            }
        }

        private void eqflat_Click(object sender, RoutedEventArgs e)
        {
            // Anything other than Yes leaves every band untouched.
            if (MessageBox.Show("All Filter will be reset!\nDo you want to continue?", "Flatten EQ", MessageBoxButton.YesNo, MessageBoxImage.Warning) != MessageBoxResult.Yes)
            {
                return;
            }
            // set in struct

            for (int i = 0; i < 6; i++)
            {
                // Low shelf, high shelf and type value 0 keep their type and only lose their gain;
                // every other type becomes PEQ with 0 gain. Each band is recalculated, shown,
                // plotted and written before the next one.
                if ((globaldevicedata.channeleqarray[Channel, i].eq.type == DSP.FILTERTYPES.LOSHELV) ||
                    (globaldevicedata.channeleqarray[Channel, i].eq.type == DSP.FILTERTYPES.HISHELV) ||
                    ((int)globaldevicedata.channeleqarray[Channel, i].eq.type == 0))
                    globaldevicedata.channeleqarray[Channel, i].eq.gain = 0;                        //flatten the shelvs
                else
                {
                    globaldevicedata.channeleqarray[Channel, i].eq.type = DSP.FILTERTYPES.PEQ;      // set to EQ type
                    globaldevicedata.channeleqarray[Channel, i].eq.gain = 0;
                }
                globaldevicedata.channeleqarray[Channel, i].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.channeleqarray[Channel, i].eq);
                eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.channeleqarray[Channel, i].eq);
                bodeplot.CalculateFilter(DATATYPE.CHANNELEQ, Channel, i);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.CHANNELEQ, Channel, i, ref globaldevicedata.channeleqarray[Channel, i].eq);
            }
            // Channel-wide curves are rebuilt once, after all six bands have been reset.
            bodeplot.CalculateFilter0(DATATYPE.CHANNELEQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.CHANNELEQ, Channel);
            bodeplot.UpdatePolyLine0(Channel);
        }

        //---------------------------------------------------------------------------------------------------------

        public int Channel
        {
            get
            {
                return channel;
            }
            set
            {
                // The field must be stored first, because BringEQBankToForeground loads the
                // controls from Channel.
                channel = value;
                BringEQBankToForeground(value);
            }
        }

        //---------------------------------------------------------------------------------------------------------

        public void CopyEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        public void PasteEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = Clipboard.ContainsData("CHANNELEQFILTERBANK");
        }

        public void PasteEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        private void pasteeqbank_Click(object sender, RoutedEventArgs e)
        {
            MenuItem mi = sender as MenuItem;
            // The menu item's Tag gives the target channel, which may differ from the visible one.
            int i= int.Parse(mi.Tag.ToString());

            System.IO.MemoryStream ms=(System.IO.MemoryStream)Clipboard.GetData("CHANNELEQFILTERBANK");
            DSP.EQBANK eqbank;

            eqbank = new DSP.EQBANK();
            // Exactly Marshal.SizeOf(DSP.EQBANK) bytes are read, the same count copyeqbank_Click
            // writes, and are turned back into the struct through unmanaged memory that is freed
            // straight after.
            int structsize = System.Runtime.InteropServices.Marshal.SizeOf(eqbank);
            byte[] databuffer = new byte[structsize];
            ms.Read(databuffer, 0, structsize);
            System.IntPtr unmanagedmem = System.Runtime.InteropServices.Marshal.AllocHGlobal(structsize);
            System.Runtime.InteropServices.Marshal.Copy(databuffer, 0, unmanagedmem, structsize);

            eqbank = (DSP.EQBANK)System.Runtime.InteropServices.Marshal.PtrToStructure(unmanagedmem, typeof(DSP.EQBANK));
            System.Runtime.InteropServices.Marshal.FreeHGlobal(unmanagedmem);
            // Nrofeq is capped at six bands. For example, a value of 10 gives 6, and a value of 3
            // replaces only bands 0 to 2 while bands 3 to 5 keep their values.
            if (eqbank.nrofeq > 6) eqbank.nrofeq = 6;
            for (int j = 0; j < eqbank.nrofeq; j++)
            {
                globaldevicedata.channeleqarray[i, j].Parameter(bodeplot.GetSampleRate(), ref eqbank.eqs[j]);
                // The controls show only the visible channel, but the plot and the device are
                // updated for every pasted channel.
                if (Channel == i)
                {
                    eqfilterbank.eqcontrols[j].SetParameter(ref globaldevicedata.channeleqarray[i, j].eq);
                }
                bodeplot.CalculateFilter(DATATYPE.CHANNELEQ, i, j);

                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.CHANNELEQ, i, j, ref globaldevicedata.channeleqarray[i, j].eq);
            }

            bodeplot.CalculateFilter0(DATATYPE.CHANNELEQ, i);
            bodeplot.CalculateFilter00(DATATYPE.CHANNELEQ, i);
            bodeplot.UpdatePolyLine0(i);
        }

        private void copyeqbank_Click(object sender, RoutedEventArgs e)
        {
            MenuItem mi=sender as MenuItem;
            int i= int.Parse(mi.Tag.ToString());

            DSP.EQBANK eqbank = new DSP.EQBANK();
            // Entries 6 to 9 keep default values, and nrofeq tells the reader how many entries
            // count.
            eqbank.eqs = new DSP.EQPARAMETER[10];

            int structsize = System.Runtime.InteropServices.Marshal.SizeOf(eqbank);

            eqbank.nrofeq = 6;
            for (int j = 0; j < 6; j++)
            {
                eqbank.eqs[j] = globaldevicedata.channeleqarray[i, j].eq;
            }
            byte[] databuffer = new byte[structsize];
            System.IO.MemoryStream ms=new System.IO.MemoryStream(structsize);
            System.IntPtr unmanagedmem = System.Runtime.InteropServices.Marshal.AllocHGlobal(structsize);
            // The struct is marshalled into unmanaged memory and copied into a byte buffer of the
            // same size; that buffer is what goes into the stream.
            System.Runtime.InteropServices.Marshal.StructureToPtr(eqbank, unmanagedmem, true);
            System.Runtime.InteropServices.Marshal.Copy(unmanagedmem, databuffer, 0, structsize);
            System.Runtime.InteropServices.Marshal.FreeHGlobal(unmanagedmem);
            ms.Write(databuffer, 0, structsize);
            // The clipboard gets the stream under the custom format name that the paste handlers
            // check for.
            Clipboard.SetData("CHANNELEQFILTERBANK", ms);
        }

        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // A change in visibility before eqfilterbank is assigned is ignored.
            if (eqfilterbank == null)
            {
                return;
            }
            if ((bool)e.NewValue)
            {
                for (int i = 0; i < eqfilterbank.eqcontrols.Length; i++)
                {
                    // The handler is added on each show and removed on each hide, so as long as
                    // shows and hides alternate, each control holds one subscription and edits
                    // reach this window only while it is visible.
                    eqfilterbank.eqcontrols[i].Parameter += new RoutedEventHandler(eq_Parameter);

                    // The Contains check stops repeated shows from adding "Allpass" to a control's
                    // list more than once.
                    if (!eqfilterbank.eqcontrols[i].eqfilter.Items.Contains("Allpass"))
                    {
                        eqfilterbank.eqcontrols[i].eqfilter.Items.Add("Allpass");
                    }
                    eqfilterbank.eqcontrols[i].Format = "CHANNELEQ";
                }
                // Six controls wide plus one left margin each. For example, a width of 100 and a
                // margin of 5 give 630.
                eqfilterbank.Width = 6 * (eqfilterbank.eqcontrols[0].Width + eqfilterbank.eqcontrols[1].Margin.Left);
                bodeplot.Visibility = eqfilterbank.Visibility = Visibility.Visible;
                bodeplot.Format = DATATYPE.CHANNELEQ;
                bodeplot.ActiveChannel = this.Channel;
                // The toggle buttons are set from the plot's current flags, so the plot's state
                // wins over whatever the buttons showed before.
                rb25db.IsChecked = !(bool)(bodeplot.Show50db);
                rb50db.IsChecked = (bool)(bodeplot.Show50db);
                magnitudebtn.IsChecked = (bool)(bodeplot.ShowMagnitude);
                phasebtn.IsChecked = !(bool)bodeplot.ShowMagnitude;
                resultbtn.IsChecked = bodeplot.ShowResult;
                sumbtn.IsChecked = bodeplot.ShowSum;
                includespeakerbtn.IsChecked = bodeplot.ShowSpeaker;
                includedelaybtn.IsChecked = bodeplot.ShowDelay;
            }
			else
			{
                for (int i = 0; i < eqfilterbank.eqcontrols.Length; i++)
                {
                    // Removing a new delegate works because delegates compare equal by target and
                    // method.
                    eqfilterbank.eqcontrols[i].Parameter -= new RoutedEventHandler(eq_Parameter);
                }
                bodeplot.Visibility = eqfilterbank.Visibility = Visibility.Hidden;
            }

        }

    }
}
