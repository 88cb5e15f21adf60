/*
 * A WPF control for editing a five-band line-array equalizer per channel, working on a shared
 * DEVICE block, a Bodeplot and an EQFilterBank that the caller assigns before use. Edits come from
 * the filter controls (eq_Parameter), from drags in the plot (BodeplotNotify), from flatten and
 * from paste. Each edit lands in globaldevicedata.linearrayeqarray[channel, band] and is sent to
 * the device through fnPtrCommand. The plot then recomputes that band's curve and after it the
 * channel-level curves (CalculateFilter0, CalculateFilter00). Showing the control subscribes the
 * band handlers and syncs the toggle buttons, and hiding it unsubscribes them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

using DSP;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Interop;
using Microsoft.Win32;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for LineArrayEQWindow.xaml
    /// </summary>
    public partial class LineArrayEQWindow : UserControl
    {
        /// <summary>
        /// Routed commands registered against this control type; their CanExecute and Executed
        /// handlers are defined further down.
        /// </summary>
        public static RoutedCommand CopyEQFilterBankCommand = new RoutedCommand("CopyEQFilterBankCommand", typeof(LineArrayEQWindow));
        public static RoutedCommand PasteEQFilterBankCommand = new RoutedCommand("PasteEQFilterBankCommand", typeof(LineArrayEQWindow));

        /// <summary>
        /// Shared device state: linearrayeqarray is indexed [channel, band] and hdev is the handle
        /// passed to the native call. It must be assigned before Init or before the control becomes
        /// visible.
        /// </summary>
        public DEVICE globaldevicedata;
        int fingerprint;

        /// <summary>
        /// Both are assigned from outside; Window_IsVisibleChanged does nothing while eqfilterbank
        /// is still null.
        /// </summary>
        public Bodeplot bodeplot;
        public EQFilterBank eqfilterbank;

        /// <summary>
        /// Backing field for Channel; assign through the property so the filter bank and plot
        /// follow the change.
        /// </summary>
        int channel;


        /// <summary>
        /// Native entry point that sends one band's parameters for channel c and band idx to the
        /// device identified by h; callers here ignore its return value.
        /// </summary>
        [DllImport("TGXDSPUI.dll", CallingConvention = CallingConvention.StdCall)]
        static extern int fnPtrCommand(Int64 h, CMD cmd, int c, int idx, ref EQPARAMETER ptr);

        public LineArrayEQWindow()
        {
            InitializeComponent();
        }

        public void Init()
        {
            // The outer loop runs only for channel 0, so Init loads just that channel into the
            // five controls and its curves.
            for (int i = 0; i < 1; i++)
            {
                for (int j = 0; j < 5; j++)
                {
                    eqfilterbank.eqcontrols[j].SetParameter(ref globaldevicedata.linearrayeqarray[i, j].eq);
                    bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, i, j);
                }
                // Channel-level curves are computed after the per-band ones, the same order used
                // by every update path in this class.
                bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, i);
                bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, i);
            }
        }

        public void setNrOfChannels()
        {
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
        /// Re-derives the band's stored parameters at the plot's current sample rate and recomputes
        /// its curves, without sending anything to the device or redrawing the polyline.
        /// </summary>
        public void FilterUpdated(int c, int eq)
        {
            globaldevicedata.linearrayeqarray[c,eq].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.linearrayeqarray[c, eq].eq);
            bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, c,eq);

            bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ,c);
            bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, c);
        }

        // callback from bode plot
        public int BodeplotNotify(Bodeplot.NotifyInfo ni)
        {
            switch (ni.ni)
            {
                case Bodeplot.NOFIFYINFO.HIGHLIGHT:
                    // While highlighted, the band label takes the colour style of the active
                    // channel (0 to 7); any other channel number leaves the style unchanged, and
                    // un-highlighting always restores the black style.
                    if (ni.b)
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
                            case 6:
                                eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("WhiteLabelStyle");
                                break;
                            case 7:
                                eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("GrayLabelStyle");
                                break;
                        }
                    }
                    else
                        eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("BlackLabelStyle");
                    break;
                case Bodeplot.NOFIFYINFO.FREQGAIN:
                    // Values are read from globaldevicedata rather than from ni, so the array must
                    // already hold the dragged values; the frequency is rounded to the nearest
                    // integer by adding 0.5 and truncating, e.g. 999.6 gives 1000.
                    eqfilterbank.eqcontrols[ni.filterpoint].SetFreq((int)(globaldevicedata.linearrayeqarray[Channel, ni.filterpoint].eq.freq + 0.5));
                    eqfilterbank.eqcontrols[ni.filterpoint].SetGain(globaldevicedata.linearrayeqarray[Channel, ni.filterpoint].eq.gain);
                    fnPtrCommand(globaldevicedata.hdev, CMD.LINEARRAYEQ, Channel, ni.filterpoint, ref globaldevicedata.linearrayeqarray[Channel, ni.filterpoint].eq);
                    break;
                case Bodeplot.NOFIFYINFO.QUALITY:
                    eqfilterbank.eqcontrols[ni.filterpoint].SetQ(globaldevicedata.linearrayeqarray[Channel, ni.filterpoint].eq.quality);
                    fnPtrCommand(globaldevicedata.hdev, CMD.LINEARRAYEQ, Channel, ni.filterpoint, ref globaldevicedata.linearrayeqarray[Channel, ni.filterpoint].eq);
                    break;
            }
            // Returns 0 for every notification.
            return 0;
        }

        private void eq_Parameter(object sender, RoutedEventArgs e)
        {
            EQParameterEventArgs ea = e as EQParameterEventArgs;
            EQControl eqcontrol = sender as EQControl;

            // The band index comes from the sending control's Tag, which must hold an integer
            // string matching its position in eqcontrols.
            int eq = int.Parse(eqcontrol.Tag.ToString());

            // The device receives the control's raw values first; Parameter then stores them at
            // the current sample rate, and SetParameter writes the stored values back into the
            // control.
            fnPtrCommand(globaldevicedata.hdev, CMD.LINEARRAYEQ, Channel, eq, ref ea.eq);

            globaldevicedata.linearrayeqarray[Channel,eq].Parameter(bodeplot.GetSampleRate(), ref ea.eq);
            eqfilterbank.eqcontrols[eq].SetParameter(ref globaldevicedata.linearrayeqarray[Channel, eq].eq);
            bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, Channel, eq);

            bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, Channel);

            // Unlike FilterUpdated, this path also redraws the channel's polyline.
            bodeplot.UpdatePolyLine0(Channel);
        }

        private void db_Click(object sender, RoutedEventArgs e)
        {
            // The two radio buttons are exclusive, so 50 dB mode is simply "not 25 dB".
            bodeplot.Show50db = !rb25db.IsChecked.Value;
        }

        private void magnitudebtn_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowMagnitude = magnitudebtn.IsChecked.Value;
        }

        private void channel_Click(object sender, RoutedEventArgs e)
        {
            // The local variable shadows the field; assigning through Channel runs
            // BringEQBankToForeground.
            int channel = int.Parse((sender as RadioButton).Tag.ToString());

            Channel = channel;
        }

        public int Channel
        {
            get { return channel; }
            set 
            { 
                channel = value;
                BringEQBankToForeground(value);
            }
        }

        /// <summary>
        /// Loads the bank through the Channel property, not c; both are equal when called from the
        /// setter or from Window_IsVisibleChanged.
        /// </summary>
        public void BringEQBankToForeground(int c)
        {
            bodeplot.ActiveChannel = c;
            CheckFiltertypes();

            for (int j = 0; j < 5; j++)
            {
                eqfilterbank.eqcontrols[j].SetParameter(ref globaldevicedata.linearrayeqarray[Channel, j].eq);
            }
        }

        private void eqflat_Click(object sender, RoutedEventArgs e)
        {
            if (MessageBox.Show("All filters will be reset!\nDo you want to continue?", "Flatten EQ", MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) != MessageBoxResult.Yes)
                return;

            for (int j = 0; j < 5; j++)
            {
                // Shelving types and LORFB keep their type and only lose their gain; every other
                // type is turned into a PEQ with gain 0. Each band is then re-derived, shown,
                // recalculated and sent to the device.
                if (globaldevicedata.linearrayeqarray[Channel, j].eq.type == FILTERTYPES.LOSHELV
                    || globaldevicedata.linearrayeqarray[Channel, j].eq.type == FILTERTYPES.HISHELV
                    || globaldevicedata.linearrayeqarray[Channel, j].eq.type == FILTERTYPES.LOSHELVQ
                    || globaldevicedata.linearrayeqarray[Channel, j].eq.type == FILTERTYPES.HISHELVQ
                    || globaldevicedata.linearrayeqarray[Channel, j].eq.type == FILTERTYPES.LORFB)
                {
                    globaldevicedata.linearrayeqarray[Channel, j].eq.gain = 0;
                }
                else
                {
                    globaldevicedata.linearrayeqarray[Channel, j].eq.type = FILTERTYPES.PEQ;
                    globaldevicedata.linearrayeqarray[Channel, j].eq.gain = 0;
                }

                globaldevicedata.linearrayeqarray[Channel, j].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.linearrayeqarray[Channel, j].eq);
                eqfilterbank.eqcontrols[j].SetParameter(ref globaldevicedata.linearrayeqarray[Channel, j].eq);

                bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, Channel, j);
                fnPtrCommand(globaldevicedata.hdev, CMD.LINEARRAYEQ, Channel, j, ref globaldevicedata.linearrayeqarray[Channel, j].eq);
            }

            // Channel curves and the polyline are updated once after all five bands are reset.
            bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, Channel);
            bodeplot.UpdatePolyLine0(Channel);
        }

        public void CopyEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        public void PasteEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Paste is enabled only while the clipboard holds data in the custom bank format
            // written by copyeqbank_Click.
            e.CanExecute = Clipboard.ContainsData("LINEARRAYEQFILTERBANK");
        }

        public void PasteEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        private void pasteeqbank_Click(object sender, RoutedEventArgs e)
        {
            MenuItem mi = sender as MenuItem;
            // The menu item's Tag selects the target channel, which may differ from the active
            // one.
            int eqbank = int.Parse(mi.Tag.ToString());

            // Reads one EQBANK's worth of bytes from the stream's current position.
            MemoryStream ms = (System.IO.MemoryStream)Clipboard.GetData("LINEARRAYEQFILTERBANK");

            DSP.EQBANK eqfilt = new DSP.EQBANK();

            int s = Marshal.SizeOf(eqfilt);
            byte[] b = new byte[s];

            ms.Read(b, 0, s);

            // Copy the byte array to unmanaged memory
            IntPtr ptr = Marshal.AllocHGlobal(s);
            // The bytes go through a temporary unmanaged buffer so PtrToStructure can rebuild the
            // struct; the buffer is freed right after.
            Marshal.Copy(b, 0, ptr, s);

            eqfilt = (EQBANK)Marshal.PtrToStructure(ptr, typeof(EQBANK));
            Marshal.FreeHGlobal(ptr);

            // Each channel holds five bands, so a larger count is clamped, e.g. nrofeq 10 becomes
            // 5.
            if (eqfilt.nrofeq > 5)
                eqfilt.nrofeq = 5;

            for (int i = 0; i < eqfilt.nrofeq; i++)
            {
                globaldevicedata.linearrayeqarray[eqbank, i].Parameter(bodeplot.GetSampleRate(), ref eqfilt.eqs[i]);

                // The controls only show the active channel, so they are refreshed only when
                // pasting into it; curves and the device are updated for any target bank.
                if (Channel == eqbank)
                    eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.linearrayeqarray[eqbank, i].eq);

                bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, eqbank, i);
                fnPtrCommand(globaldevicedata.hdev, CMD.LINEARRAYEQ, eqbank, i, ref globaldevicedata.linearrayeqarray[eqbank, i].eq);
            }

            bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, eqbank);
            bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, eqbank);
            bodeplot.UpdatePolyLine0(eqbank);
        }

        private void copyeqbank_Click(object sender, RoutedEventArgs e)
        {
            MenuItem mi = sender as MenuItem;
            int eqbank = int.Parse(mi.Tag.ToString());

            DSP.EQBANK eqfilt = new DSP.EQBANK();
            // The array has ten entries but only the first five are filled below, and nrofeq
            // records that count.
            eqfilt.eqs = new DSP.EQPARAMETER[10];

            int s = Marshal.SizeOf(eqfilt);

            eqfilt.nrofeq = 5;

            for (int i = 0; i < 5; i++)
            {
                eqfilt.eqs[i] = globaldevicedata.linearrayeqarray[eqbank, i].eq;
            }

            byte[] b = new byte[s];
            MemoryStream ms = new MemoryStream(s);

            // Copy the structure to unmanaged memory
            IntPtr ptr = Marshal.AllocHGlobal(s);
            // The struct is marshalled into unmanaged memory and copied out as bytes, which are
            // written to a stream stored under the same format name that paste reads.
            Marshal.StructureToPtr(eqfilt, ptr, true);

            Marshal.Copy(ptr, b, 0, s);
            Marshal.FreeHGlobal(ptr);
            ms.Write(b, 0, s);
            Clipboard.SetData("LINEARRAYEQFILTERBANK", ms);
        }

        private void CheckFiltertypes()
        {
            for (int i = 0; i < eqfilterbank.eqcontrols.Length; i++)
            {
                // Adjusts each filter-type list for this window: removes Notch, inserts LoshelvQ
                // at index 2 and then HishelvQ at index 4, which counts the newly inserted entry,
                // and appends Allpass. The Contains checks keep repeated calls from adding
                // duplicates.
                if (eqfilterbank.eqcontrols[i].eqfilter.Items.Contains("Notch")) eqfilterbank.eqcontrols[i].eqfilter.Items.Remove("Notch");
                if (!eqfilterbank.eqcontrols[i].eqfilter.Items.Contains("LoshelvQ")) eqfilterbank.eqcontrols[i].eqfilter.Items.Insert(2, "LoshelvQ");
                if (!eqfilterbank.eqcontrols[i].eqfilter.Items.Contains("HishelvQ")) eqfilterbank.eqcontrols[i].eqfilter.Items.Insert(4, "HishelvQ");
                if (!eqfilterbank.eqcontrols[i].eqfilter.Items.Contains("Allpass")) eqfilterbank.eqcontrols[i].eqfilter.Items.Add("Allpass");
            }
        }

        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (eqfilterbank == null)
                return;

            if ((bool)e.NewValue)
            {
                // On becoming visible the bank for the current channel is loaded first, then the
                // band handlers are attached.
                BringEQBankToForeground(Channel);

                for (int i = 0; i < eqfilterbank.eqcontrols.Length; i++)
                {
                    // A handler is added on every show and removed on every hide, so each visible
                    // period has one subscription per control.
                    eqfilterbank.eqcontrols[i].Parameter += new RoutedEventHandler(eq_Parameter);
                    eqfilterbank.eqcontrols[i].Format = "LINEARRAYEQ";
                }

                // Width for five controls, each counted as its own width plus the left margin of
                // the second control, e.g. 80 + 10 gives 450.
                eqfilterbank.Width = (5) * (eqfilterbank.eqcontrols[0].Width + eqfilterbank.eqcontrols[1].Margin.Left);
                bodeplot.Visibility = eqfilterbank.Visibility = Visibility.Visible;
                bodeplot.Format = DATATYPE.LINEARRAYEQ;
                bodeplot.ActiveChannel = Channel;

                // The dB range and magnitude/phase buttons take their state from the plot, while
                // the remaining toggles push their state to the plot; == true treats an unset
                // button as off.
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
                for (int i = 0; i < eqfilterbank.eqcontrols.Length; i++)
                    eqfilterbank.eqcontrols[i].Parameter -= new RoutedEventHandler(eq_Parameter);

                // Hidden keeps layout space, unlike Collapsed.
                bodeplot.Visibility = eqfilterbank.Visibility = Visibility.Hidden;
            }
        }
    }
}
