/*
 * Edits a five-band equalizer for each output channel of a line array and keeps three views of it
 * in step: the shared array linearrayeqarray[channel, band], the five controls of eqfilterbank
 * (which always show the selected Channel), and the Bodeplot curves. Edits arrive from the
 * controls, from the plot, from flatten and from clipboard paste. Each path recomputes the band
 * with Parameter at the plot's sample rate, refreshes the plot per band and then per channel, and
 * passes the band to fnPtrCommand. globaldevicedata, bodeplot and eqfilterbank are assigned from
 * outside and must be set before Init, setNrOfChannels or showing the window.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.IO;
using DSP;

namespace DSPControllerUI {
    /// <summary>
    /// Interaction logic for LineArrayEQWindow.xaml
    /// </summary>
    public partial class LineArrayEQWindow : UserControl {
        /// <summary>
        /// Native entry point that takes the device handle, a command, the channel, the band index
        /// and the parameter struct by reference; every call here ignores its return value.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI", EntryPoint = "fnPtrCommand")]
        private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref EQPARAMETER ptr);
        /// <summary>
        /// Shared device state: hdev, nrofchannels, the tgx labels and linearrayeqarray, indexed
        /// [channel 0..7, band 0..4].
        /// </summary>
        public DEVICE globaldevicedata = null;
        private int fingerprint = 0;
        public Bodeplot bodeplot = null;
        public EQFilterBank eqfilterbank = null;
        /// <summary>
        /// Radio buttons indexed by channel number; the constructor fills them from out1..out8
        /// after InitializeComponent has created those elements.
        /// </summary>
        public RadioButton[] outp = new RadioButton[8];
        /// <summary>
        /// Backing field for Channel; assigning it directly skips the refresh that the Channel
        /// setter performs.
        /// </summary>
        private int channel = 0;

        public static RoutedCommand CopyEQFilterBankCommand = new RoutedCommand("CopyEQFilterBankCommand", typeof(LineArrayEQWindow));
        public static RoutedCommand PasteEQFilterBankCommand = new RoutedCommand("PasteEQFilterBankCommand", typeof(LineArrayEQWindow));

        public LineArrayEQWindow() {
            InitializeComponent();
            outp[0] = out1;
            outp[1] = out2;
            outp[2] = out3;
            outp[3] = out4;
            outp[4] = out5;
            outp[5] = out6;
            outp[6] = out7;
            outp[7] = out8;
        }

        /// <summary>
        /// Recomputes the plot for every channel whose button exists, but loads the controls only
        /// for the selected channel. Per-band CalculateFilter calls come before CalculateFilter0
        /// and CalculateFilter00, the order used in every edit path here.
        /// </summary>
        public void Init() {
            for(int i = 0; i < 8; i++) {
                if(outp[i] != null) {
                    for(int j = 0; j < 5; j++) {
                        // update eq control
                        if(i == channel) eqfilterbank.eqcontrols[j].SetParameter(ref globaldevicedata.linearrayeqarray[i, j].eq);
                        // update bode plot
                        bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, i, j);
                    }
                    bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, i);
                    bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, i);
                }
            }
        }

        /// <summary>
        /// On tgx devices the first nrofchannels buttons get upper-case labels. Buttons from
        /// nrofchannels up to index 7 are then hidden. For example, with nrofchannels 4, out5..out8
        /// are hidden. Hidden, unlike Collapsed, keeps their layout space.
        /// </summary>
        public void setNrOfChannels() {
            if (globaldevicedata.tgx)
            {
                for (int i=0; i < globaldevicedata.nrofchannels; i++)
                {
                    outp[i].Content = globaldevicedata.tgxchannellabel[i].ToUpper();
                }
            }
            for (int i = globaldevicedata.nrofchannels; i < 8; i++)
                outp[i].Visibility = System.Windows.Visibility.Hidden;
        }
        private void includespeaker_Click(object sender, RoutedEventArgs e) {
            bodeplot.ShowSpeaker = (bool)includespeakerbtn.IsChecked;
        }

        private void includedelay_Click(object sender, RoutedEventArgs e) {
            bodeplot.ShowDelay = (bool)includedelaybtn.IsChecked;
        }

        private void result_Click(object sender, RoutedEventArgs e) {
            bodeplot.ShowResult = (bool)resultbtn.IsChecked;
        }

        private void sum_Click(object sender, RoutedEventArgs e) {
            bodeplot.ShowSum = (bool)sumbtn.IsChecked;
        }

        /// <summary>
        /// Recomputes one band from its own stored eq and redraws that band and the channel curves.
        /// It neither sends anything to the device nor touches the controls, and it returns early
        /// when channel c has no button.
        /// </summary>
        public void FilterUpdated(int c, int eq) {
            if(outp[c] == null)
                return;
            globaldevicedata.linearrayeqarray[c, eq].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.linearrayeqarray[c, eq].eq);
            // update bode plot
            bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, c, eq);
            bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, c);
            bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, c);
        }

        /// <summary>
        /// notifications for the bode plot
        /// </summary>
        public int BodeplotNotify(Bodeplot.NotifyInfo ni) {
            // Always returns 0.
            switch(ni.ni) {
                case Bodeplot.NOFIFYINFO.HIGHLIGHT:
                    // A highlighted band label takes the style of the selected channel, and
                    // un-highlighting returns it to black; a Channel outside 0..7 leaves the style
                    // unchanged.
                    if(ni.b) {
                        switch(channel) {
                            case 0:// GREEN
                                eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("GreenLabelStyle");
                                break;
                            case 1:// ORANGE
                                eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("OrangeLabelStyle");
                                break;
                            case 2:// RED
                                eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("RedLabelStyle");
                                break;
                            case 3:// YELLOW
                                eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("YellowLabelStyle");
                                break;
                            case 4:// LIGHTBLUE
                                eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("LightBlueLabelStyle");
                                break;
                            case 5:// MAGENTA
                                eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("MagentaLabelStyle");
                                break;
                            case 6:// WHITE
                                eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("WhiteLabelStyle");
                                break;
                            case 7:// GRAY
                                eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("GrayLabelStyle");
                                break;
                        }
                    } else {
                        eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("BlackLabelStyle");
                    }
                    break;
                case Bodeplot.NOFIFYINFO.FREQGAIN:
                    // The plot has already stored the dragged values in linearrayeqarray, so they
                    // are read back from there. Frequency is rounded to the nearest integer, so
                    // 999.6 + .5 = 1000.1 becomes 1000.
                    eqfilterbank.eqcontrols[ni.filterpoint].SetFreq((int)(globaldevicedata.linearrayeqarray[Channel, ni.filterpoint].eq.freq + .5));
                    eqfilterbank.eqcontrols[ni.filterpoint].SetGain(globaldevicedata.linearrayeqarray[Channel, ni.filterpoint].eq.gain);
                    // Sends the whole stored band, not only frequency and gain.
                    fnPtrCommand(globaldevicedata.hdev, CMD.LINEARRAYEQ, Channel, ni.filterpoint, ref globaldevicedata.linearrayeqarray[Channel, ni.filterpoint].eq);
                    break;
                case Bodeplot.NOFIFYINFO.QUALITY:
                    // Sends the whole band after the plot has changed only its quality.
                    eqfilterbank.eqcontrols[ni.filterpoint].SetQ(globaldevicedata.linearrayeqarray[Channel, ni.filterpoint].eq.quality);
                    fnPtrCommand(globaldevicedata.hdev, CMD.LINEARRAYEQ, Channel, ni.filterpoint, ref globaldevicedata.linearrayeqarray[Channel, ni.filterpoint].eq);
                    break;
                default:
                    break;
            }
            return 0;
        }

        private void eq_Parameter(object sender, RoutedEventArgs e) {
            EQParameterEventArgs eqe = e as EQParameterEventArgs;
            EQControl eq = sender as EQControl;
            // Each control's Tag holds its band index 0..4 as text; it is parsed on every event.
            int idx = int.Parse(eq.Tag.ToString());
            // send to DSP
            fnPtrCommand(globaldevicedata.hdev, CMD.LINEARRAYEQ, Channel, idx, ref eqe.eq);
            // update EQFilterBank
            globaldevicedata.linearrayeqarray[Channel, idx].Parameter(bodeplot.GetSampleRate(), ref eqe.eq);
            // The control is reloaded from the stored band, so it shows what Parameter left there.
            eqfilterbank.eqcontrols[idx].SetParameter(ref globaldevicedata.linearrayeqarray[Channel, idx].eq);

            bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, Channel, idx);
            bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, Channel);
            bodeplot.UpdatePolyLine0(Channel);
        }

        private void db_Click(object sender, RoutedEventArgs e) {
            // !IsChecked is null when IsChecked is null, and null == true is false. So unchecked
            // 25 dB (false) gives Show50db true, and checked (true) gives false.
            bodeplot.Show50db = !rb25db.IsChecked == true;
        }

        private void magnitudebtn_Click(object sender, RoutedEventArgs e) {
            bodeplot.ShowMagnitude = (bool)magnitudebtn.IsChecked;
        }

        private void channel_Click(object sender, RoutedEventArgs e) {
            // The button's Tag is the channel index; assigning Channel reloads the controls and
            // the plot.
            int tag = int.Parse((sender as RadioButton).Tag.ToString());
            // bring out selected out to foreground
            Channel = tag;
        }

        /// <summary>
        /// c only sets the plot's ActiveChannel, while the controls load from Channel; every caller
        /// here passes Channel, so both agree. CheckFiltertypes runs first so the filter lists
        /// already hold the line-array choices when SetParameter loads each band.
        /// </summary>
        public void BringEQBankToForeground(int c) {
            bodeplot.ActiveChannel = c;// update bodeplot to represent eqbank
            CheckFiltertypes();
            for(int i = 0; i < 5; i++) {
                // update eq control
                eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.linearrayeqarray[Channel, i].eq);
            }
        }

        private void eqflat_Click(object sender, RoutedEventArgs e) {
            // The default button is No, so pressing Enter keeps the filters.
            if(MessageBox.Show("All filters will be reset!\nDo you want to continue?", "Flatten EQ",
                MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No, MessageBoxOptions.None) == MessageBoxResult.Yes) {
                for(int i = 0; i < 5; i++) {
                    // reset
                    if(globaldevicedata.linearrayeqarray[Channel, i].eq.type == FILTERTYPES.LOSHELV ||
                        globaldevicedata.linearrayeqarray[Channel, i].eq.type == FILTERTYPES.HISHELV ||
                        globaldevicedata.linearrayeqarray[Channel, i].eq.type == FILTERTYPES.LOSHELVQ ||
                        globaldevicedata.linearrayeqarray[Channel, i].eq.type == FILTERTYPES.HISHELVQ ||
                        globaldevicedata.linearrayeqarray[Channel, i].eq.type == FILTERTYPES.OFF) {
                        globaldevicedata.linearrayeqarray[Channel, i].eq.gain = 0f;
                    } else {
                        globaldevicedata.linearrayeqarray[Channel, i].eq.type = FILTERTYPES.PEQ;
                        globaldevicedata.linearrayeqarray[Channel, i].eq.gain = 0f;
                    }
                    globaldevicedata.linearrayeqarray[Channel, i].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.linearrayeqarray[Channel, i].eq);
                    eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.linearrayeqarray[Channel, i].eq);
                    bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, Channel, i);
                    // Each band is sent separately, while the channel-wide curves are computed
                    // once after the loop.
                    fnPtrCommand(globaldevicedata.hdev, CMD.LINEARRAYEQ, Channel, i, ref globaldevicedata.linearrayeqarray[Channel, i].eq);
                }
                bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, Channel);
                bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, Channel);
                bodeplot.UpdatePolyLine0(Channel);
            }
        }

        public int Channel {
            get {
                return channel;
            }
            // The setter always refreshes, even when the value is unchanged.
            set {
                channel = value;
                BringEQBankToForeground(value);
            }
        }

        #region commands
        public void CopyEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e) {
            e.CanExecute = true;
        }
        public void CopyEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e) {
        }
        public void PasteEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e) {
            // Paste is enabled only when the clipboard holds the format that copyeqbank_Click
            // writes.
            e.CanExecute = Clipboard.ContainsData("LINEARRAYEQFILTERBANK");
        }
        public void PasteEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e) {
            e.Handled = true;
        }

        /// <summary>
        /// The menu item's Tag picks the target channel, which may differ from the selected one.
        /// The bytes read back are the struct image written by copyeqbank_Click.
        /// </summary>
        private void pasteeqbank_Click(object sender, RoutedEventArgs e) {
            MenuItem mi = sender as MenuItem;
            int i = int.Parse(mi.Tag.ToString());
            MemoryStream ms = (MemoryStream)Clipboard.GetData("LINEARRAYEQFILTERBANK");
            // convert back to unmanged code
            EQBANK eqbank = new EQBANK();
            // Exactly Marshal.SizeOf(EQBANK) bytes are read and copied into unmanaged memory, so
            // PtrToStructure can rebuild the struct with its own layout.
            int n = Marshal.SizeOf(eqbank);
            byte[] buffer = new byte[n];
            ms.Read(buffer, 0, n);
            IntPtr pnt = Marshal.AllocHGlobal(n);
            Marshal.Copy(buffer, 0, pnt, n);
            eqbank = (EQBANK)Marshal.PtrToStructure(pnt, typeof(EQBANK));
            Marshal.FreeHGlobal(pnt);
            // nrofeq is capped at 5 because each channel holds five bands. A bank copied here
            // always carries 5.
            if(eqbank.nrofeq > 5) eqbank.nrofeq = 5;
            for(int j = 0; j < eqbank.nrofeq; j++) {
                globaldevicedata.linearrayeqarray[i, j].Parameter(bodeplot.GetSampleRate(), ref eqbank.eqs[j]);
                // update eq control
                if(Channel == i) eqfilterbank.eqcontrols[j].SetParameter(ref globaldevicedata.linearrayeqarray[i, j].eq);
                bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, i, j);
                fnPtrCommand(globaldevicedata.hdev, CMD.LINEARRAYEQ, i, j, ref globaldevicedata.linearrayeqarray[i, j].eq);
            }
            // update bode plot
            bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, i);
            bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, i);
            bodeplot.UpdatePolyLine0(i);
        }
        /// <summary>
        /// The Tag of the menu item selects the source channel.
        /// </summary>
        private void copyeqbank_Click(object sender, RoutedEventArgs e) {
            MenuItem mi = sender as MenuItem;
            int i = int.Parse(mi.Tag.ToString());
            // convert to unmanaged type
            EQBANK eqbank = new EQBANK();
            // The eqs array is allocated with ten entries before marshaling, but only the first
            // five are filled; the rest keep default values.
            eqbank.eqs = new EQPARAMETER[10];
            int n = Marshal.SizeOf(eqbank);
            eqbank.nrofeq = 5;
            for(int j = 0; j < eqbank.nrofeq; j++) {
                eqbank.eqs[j] = globaldevicedata.linearrayeqarray[i, j].eq;
            }
            byte[] buffer = new byte[n];
            MemoryStream ms = new MemoryStream(n);
            IntPtr pnt = Marshal.AllocHGlobal(n);
            // The struct is flattened into unmanaged memory and copied into a byte buffer. The
            // clipboard holds that buffer in a MemoryStream under the same format name that paste
            // reads.
            Marshal.StructureToPtr(eqbank, pnt, true);
            Marshal.Copy(pnt, buffer, 0, n);
            ms.Write(buffer, 0, n);
            Clipboard.SetData("LINEARRAYEQFILTERBANK", ms);
            Marshal.FreeHGlobal(pnt);
        }
        #endregion

        /// <summary>
        /// Notch is removed, LoshelvQ is inserted at index 2, HishelvQ at index 4 (counted after
        /// LoshelvQ is in place) and Allpass is appended. Each step checks Contains first, so
        /// repeated calls add no duplicates.
        /// </summary>
        private void CheckFiltertypes() {
            for(int i = 0; i < eqfilterbank.eqcontrols.Length; i++) {
                if(eqfilterbank.eqcontrols[i].eqfilter.Items.Contains("Notch"))
                    eqfilterbank.eqcontrols[i].eqfilter.Items.Remove("Notch");
                if(!eqfilterbank.eqcontrols[i].eqfilter.Items.Contains("LoshelvQ"))
                    eqfilterbank.eqcontrols[i].eqfilter.Items.Insert(2, "LoshelvQ");
                if(!eqfilterbank.eqcontrols[i].eqfilter.Items.Contains("HishelvQ"))
                    eqfilterbank.eqcontrols[i].eqfilter.Items.Insert(4, "HishelvQ");
                if(!eqfilterbank.eqcontrols[i].eqfilter.Items.Contains("Allpass"))
                    eqfilterbank.eqcontrols[i].eqfilter.Items.Add(("Allpass"));
            }
        }

        /// <summary>
        /// Shown: the controls' Parameter events are attached and tagged LINEARRAYEQ. Hidden: they
        /// are detached, so edits stop reaching this window. The -= works because a new delegate
        /// for the same method and target compares equal.
        /// </summary>
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e) {
            if(eqfilterbank != null) {
                if((bool)e.NewValue) {
                    BringEQBankToForeground(Channel);
                    // connect event handler
                    for(int i = 0; i < eqfilterbank.eqcontrols.Length; i++) {
                        eqfilterbank.eqcontrols[i].Parameter += new RoutedEventHandler(eq_Parameter);
                        eqfilterbank.eqcontrols[i].Format = "LINEARRAYEQ";
                    }
                    // The bank width is five control widths, each plus the left margin of the
                    // second control; width 120 with margin 10 gives 650.
                    eqfilterbank.Width = 5 * (eqfilterbank.eqcontrols[0].Width + eqfilterbank.eqcontrols[1].Margin.Left);
                    bodeplot.Visibility = eqfilterbank.Visibility = Visibility.Visible;
                    bodeplot.Format = DATATYPE.LINEARRAYEQ;
                    bodeplot.ActiveChannel = Channel;
                    // Scale and magnitude/phase buttons are set from the plot's state, while the
                    // four toggle buttons below push their state into the plot.
                    rb25db.IsChecked = !bodeplot.Show50db;
                    rb50db.IsChecked = bodeplot.Show50db;
                    magnitudebtn.IsChecked = bodeplot.ShowMagnitude;
                    phasebtn.IsChecked = !bodeplot.ShowMagnitude;
                    bodeplot.ShowResult = resultbtn.IsChecked == true;
                    bodeplot.ShowSum = sumbtn.IsChecked == true;
                    bodeplot.ShowSpeaker = includespeakerbtn.IsChecked == true;
                    bodeplot.ShowDelay = includedelaybtn.IsChecked == true;
                } else {
                    // remove event handler
                    for(int i = 0; i < eqfilterbank.eqcontrols.Length; i++)
                        eqfilterbank.eqcontrols[i].Parameter -= new RoutedEventHandler(eq_Parameter);
                    bodeplot.Visibility = eqfilterbank.Visibility = Visibility.Collapsed;
                }
            }
        }
    }
}
