/*
 * Edits five equalizer filters for each of six line-array outputs. One output's filters at a time
 * are shown in a filter bank beside a Bode plot. Edits from the filter controls and drag
 * notifications from the plot both update the shared device array
 * globaldevicedata.linearrayeqarray, recalculate the plot curves and write the changed filter to
 * the device. The Channel property selects which output the bank shows, and setting it reloads the
 * five controls from that array. Edit handlers are attached when the control becomes visible and
 * detached when it is hidden. A custom clipboard format carries a whole bank between outputs as
 * marshalled bytes. The public fields globaldevicedata, bodeplot and eqfilterbank are dereferenced
 * without null checks everywhere except the visibility handler, so they must be assigned before
 * Init or any handler runs.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using DSP;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for LineArrayEQWindow.xaml
    /// </summary>
    public partial class LineArrayEQWindow : UserControl
    {
        /// <summary>
        /// Paste is enabled only when the clipboard holds the bank format; copy is always enabled.
        /// </summary>
        public static RoutedCommand CopyEQFilterBankCommand = new RoutedCommand("CopyEQFilterBankCommand", typeof(LineArrayEQWindow));
        public static RoutedCommand PasteEQFilterBankCommand = new RoutedCommand("PasteEQFilterBankCommand", typeof(LineArrayEQWindow));
        public DEVICE globaldevicedata;
        /// <summary>
        /// Last lParam seen by OnTimer; the controls are reloaded only when a different value
        /// arrives.
        /// </summary>
        private int fingerprint;
        public Bodeplot bodeplot;
        public EQFilterBank eqfilterbank;

        /// <summary>
        /// Backing field for Channel, an output index from 0 to 5 used as the first index of
        /// linearrayeqarray; BodeplotNotify reads it directly to pick a label colour.
        /// </summary>
        private int channel;


        /// <summary>
        /// Output radio buttons in output order, index 0 to 5.
        /// </summary>
        public RadioButton[] outp = new RadioButton[6];

        /// <summary>
        /// Constructor
        /// </summary>
        public LineArrayEQWindow()
        {
            InitializeComponent();
            // Filled after InitializeComponent, because the named XAML elements exist only after
            // it runs.
            outp[0] = out1;
            outp[1] = out2;
            outp[2] = out3;
            outp[3] = out4;
            outp[4] = out5;
            outp[5] = out6;
        }


        /// <summary>
        /// Initialise EQWindow.
        /// </summary>
        public void Init()
        {
            // All six outputs are loaded, and the single bank of five controls holds the active
            // channel's values.
            for (int j = 0; j < 6; j++)
            {
                // Curves are calculated for every output, not just the active one, so the plot has
                // data for all six.
                for (int i = 0; i < 5;i++ )
                {
                    // Only the active output goes into the controls, because the single bank of
                    // five controls can show one output at a time.
                    if (j == Channel) eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.linearrayeqarray[j, i].eq);
                    bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, j, i);
                }
                // The two per-output calculations run after all five filter curves of that output;
                // eq_Parameter, eqflat_Click and pasteeqbank_Click keep the same order.
                bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, j);
                bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, j);
            }
        }



        /// <summary>
        /// The measured speaker response is taken in account if checked.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void includespeaker_Click(object sender, RoutedEventArgs e)
        {
            // GetValueOrDefault turns an indeterminate (null) check state into false.
            bodeplot.ShowSpeaker = includespeakerbtn.IsChecked.GetValueOrDefault();
        }


        /// <summary>
        /// The introduced delay is taken in account if checked.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void includedelay_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowDelay = includedelaybtn.IsChecked.GetValueOrDefault();
        }

        /// <summary>
        /// Show result if checked.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void result_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowResult = resultbtn.IsChecked.GetValueOrDefault();
        }

        /// <summary>
        /// Show output group if checked.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void sum_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowSum = sumbtn.IsChecked.GetValueOrDefault();
        }

        /// <summary>
        /// Sync EQWindow
        /// </summary>
        /// <param name="wParam"></param>
        /// <param name="lParam"></param>
        /// <returns></returns>
        public int OnTimer(int wParam, int lParam)
        {
            // lParam acts as a change stamp. For example, with fingerprint 0 and lParam 7 the
            // controls reload and 7 is stored, and a second tick with 7 does nothing. Only the j
            // == Channel pass does work, so only the active output's five filters are reloaded.
            // The method returns 0 in every case.
            if (fingerprint != lParam)
            {
                fingerprint = lParam;
                for (int j = 0; j < 6; j++)
                {
                    for (int i = 0; i < 5; i++)
                    {
                        if (j == Channel)
                        {
                            eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.linearrayeqarray[Channel, i].eq);
                        }
                    }
                }
            }
            return 0;
        }

        /// <summary>
        /// Handle mouse move over bode plot messages
        /// </summary>
        /// <param name="ni"></param>
        /// <returns></returns>
        public int BodeplotNotify(Bodeplot.NotifyInfo ni)
        {
            // ni.filterpoint is used as a filter index into the five controls and the array row.
            switch (ni.ni)
            {
                case Bodeplot.NOFIFYINFO.HIGHLIGHT:
                    // When highlighting is on, the filter's label takes the colour style of the
                    // active output, for example orange for output 1.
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
                            // A channel outside 0 to 5 leaves the label style as it was.
                            default:
                                break;
                        }
                        // This break leaves the outer switch, so the black style below is applied
                        // only when ni.b is false.
                        break;
                    }
                    eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("BlackLabelStyle");
                    
                    break;
                case Bodeplot.NOFIFYINFO.FREQUENCY:
                    // FREQUENCY and GAIN notifications have no effect in this window.
                    break;
                case Bodeplot.NOFIFYINFO.FREQGAIN:
                    // The values shown come from the array entry, not from ni. Frequency is
                    // rounded by adding 0.5 and truncating, so 999.6 shows as 1000.
                    eqfilterbank.eqcontrols[ni.filterpoint].SetFreq((int)(globaldevicedata.linearrayeqarray[Channel, ni.filterpoint].eq.freq + 0.5));
                    eqfilterbank.eqcontrols[ni.filterpoint].SetGain(globaldevicedata.linearrayeqarray[Channel, ni.filterpoint].eq.gain);
                    // Unlike eq_Parameter, the return value is not checked here and no plot
                    // recalculation is requested.
                    DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.LINEARRAYEQ, Channel, ni.filterpoint, ref globaldevicedata.linearrayeqarray[Channel, ni.filterpoint].eq);
                    break;
                case Bodeplot.NOFIFYINFO.GAIN:
                    break;
                case Bodeplot.NOFIFYINFO.QUALITY:
                    // Quality is shown and the whole entry is written, the same way as frequency
                    // and gain above.
                    eqfilterbank.eqcontrols[ni.filterpoint].SetQ(globaldevicedata.linearrayeqarray[Channel, ni.filterpoint].eq.quality);
                    DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.LINEARRAYEQ, Channel, ni.filterpoint, ref globaldevicedata.linearrayeqarray[Channel, ni.filterpoint].eq);
                    break;
                default:
                    break;
            }
            return 0;
        }

        /// <summary>
        /// Edit eq
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void eq_Parameter(object sender, RoutedEventArgs e)
        {
            EQParameterEventArgs eqargs = e as EQParameterEventArgs;
            EQControl eqcontrol = sender as EQControl;
            // The control's Tag holds its filter index as a string, for example "3" for the fourth
            // filter.
            int j = int.Parse(eqcontrol.Tag.ToString());
            // The edited values are applied to the active output's entry at the plot's sample
            // rate.
            globaldevicedata.linearrayeqarray[Channel, j].Parameter(bodeplot.GetSampleRate(), ref eqargs.eq);
            // The entry is passed by ref, so DeviceMessage can overwrite it. When it returns 1,
            // the entry is run through Parameter again with its own current values.
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.LINEARRAYEQ, Channel, j, ref globaldevicedata.linearrayeqarray[Channel, j].eq) == 1)
            {
                globaldevicedata.linearrayeqarray[Channel, j].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.linearrayeqarray[Channel, j].eq);
            }
            // The control is refreshed from the array, so it shows the stored values rather than
            // the ones that were typed.
            eqfilterbank.eqcontrols[j].SetParameter(ref globaldevicedata.linearrayeqarray[Channel, j].eq);
            // The order is: this filter's curve, then the output's combined curves, then the drawn
            // line.
            bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, Channel, j);
            bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, Channel);
            bodeplot.UpdatePolyLine0(Channel);
        }

        private void db_Click(object sender, RoutedEventArgs e)
        {
            // Show50db is true whenever the 25 dB button is not checked, including when it is
            // indeterminate.
            bodeplot.Show50db = !rb25db.IsChecked.GetValueOrDefault();
        }
        private void magnitudebtn_Click(object sender, RoutedEventArgs e)
        {
            // Only the magnitude button is read; the visibility handler sets the phase button to
            // its opposite.
            bodeplot.ShowMagnitude = magnitudebtn.IsChecked.GetValueOrDefault();
        }

        /// <summary>
        /// Switch to channel.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void channel_Click(object sender, RoutedEventArgs e)
        {
            RadioButton rb = sender as RadioButton;
            // The Tag holds the output index as a string. Assigning through the property makes the
            // plot and the bank follow.
            int c = int.Parse(rb.Tag.ToString());
            Channel = c;
        }


        /// <summary>
        /// Channel selection.
        /// </summary>
        public int Channel
        {
            get { return channel; }
            set
            {
                // The field is set before the call, because BringEQBankToForeground reads the
                // array row through Channel, not through its parameter.
                channel = value;
                BringEQBankToForeground(value);
            }
        }

        /// <summary>
        /// BringEQBankToForeground function.
        /// </summary>
        /// <param name="c"></param>
        public void BringEQBankToForeground(int c)
        {
            // The plot switches to c, while the controls load from Channel, which the setter has
            // already set to c.
            bodeplot.ActiveChannel = c;
            for (int i = 0; i < 5; i++)
            {
                eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.linearrayeqarray[Channel, i].eq);
            }
        }

        /// <summary>
        /// Set flat EQ curve.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void eqflat_Click(object sender, RoutedEventArgs e)
        {
            // The default button is No, and any answer but Yes returns with nothing changed.
            if (MessageBox.Show("All Filter will be reset!" + "\n" + "Do you want to continue?", "Flatten EQ", MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No) != MessageBoxResult.Yes) return;
            for (int i = 0; i < 5; i++)
            {
                // Shelving and PROPGAUSS filters keep their type and only lose their gain. Any
                // other type becomes a PEQ at 0 dB gain. Other fields are left as they are until
                // Parameter runs.
                if (globaldevicedata.linearrayeqarray[Channel, i].eq.type != FILTERTYPES.LOSHELV && globaldevicedata.linearrayeqarray[Channel, i].eq.type != FILTERTYPES.HISHELV)
                {
                    if (globaldevicedata.linearrayeqarray[Channel, i].eq.type == FILTERTYPES.PROPGAUSS)
                    {
                        globaldevicedata.linearrayeqarray[Channel, i].eq.gain = 0f;
                    }
                    else
                    {
                        globaldevicedata.linearrayeqarray[Channel, i].eq.type = FILTERTYPES.PEQ;
                        globaldevicedata.linearrayeqarray[Channel, i].eq.gain = 0f;
                    }
                }
                else
                {
                    globaldevicedata.linearrayeqarray[Channel, i].eq.gain = 0f;
                }
                // Each filter is recalculated, shown, plotted and written one by one; the output's
                // combined curves are computed once after the loop.
                globaldevicedata.linearrayeqarray[Channel, i].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.linearrayeqarray[Channel, i].eq);
                eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.linearrayeqarray[Channel, i].eq);
                bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, Channel, i);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.LINEARRAYEQ, Channel, i, ref globaldevicedata.linearrayeqarray[Channel, i].eq);

            }
            bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, Channel);
            bodeplot.UpdatePolyLine0(Channel);
        }

        /// <summary>
        /// Process copy EQFilterbank command
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void CopyEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        /// <summary>
        /// Process paste EQFilterbank command
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void PasteEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // True only when the clipboard holds the format that copyeqbank_Click writes.
            e.CanExecute = Clipboard.ContainsData("LINEARRAYEQFILTERBANK");
        }
        public void PasteEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            // Only marks the command handled; the paste itself is done by pasteeqbank_Click from a
            // menu item.
            e.Handled = true;
        }

        private void pasteeqbank_Click(object sender, RoutedEventArgs e)
        {
            // The menu item's Tag names the target output c, which may differ from the displayed
            // Channel.
            MenuItem mi = sender as MenuItem;
            int c = int.Parse(mi.Tag.ToString());
            MemoryStream s = (MemoryStream)Clipboard.GetData("LINEARRAYEQFILTERBANK");

            EQBANK eqbank = new EQBANK();

            // The byte count is the marshalled size of EQBANK, the same count copyeqbank_Click
            // writes. The bytes are moved into unmanaged memory and rebuilt as a structure.
            int size = Marshal.SizeOf(eqbank);
            byte[] a = new byte[size];
            s.Read(a, 0, size);
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.Copy(a, 0, ptr, size);
            eqbank = (EQBANK)Marshal.PtrToStructure(ptr, typeof(EQBANK));
            // PtrToStructure copies the data into a managed value, so the unmanaged block can be
            // freed straight away.
            Marshal.FreeHGlobal(ptr);
            // Each output has five filters, so a bank claiming 10 applies only the first five. A
            // bank with fewer than five leaves the remaining filters unchanged.
            if (eqbank.nrofeq > 5) eqbank.nrofeq = 5;
            for (ushort i = 0; i < eqbank.nrofeq; i++)
            {
                globaldevicedata.linearrayeqarray[c, i].Parameter(bodeplot.GetSampleRate(), ref eqbank.eqs[i]);
                // The controls change only if c is the displayed output, but the plot and the
                // device are updated for any c.
                if (Channel == c) eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.linearrayeqarray[c, i].eq);
                bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, c, i);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.LINEARRAYEQ, c, i, ref globaldevicedata.linearrayeqarray[c, i].eq);
            }
            // The target output's combined curves are computed once, after all pasted filters.
            bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, c);
            bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, c);
            bodeplot.UpdatePolyLine0(c);
        }

        /// <summary>
        /// Copy EQControl Parameters
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void copyeqbank_Click(object sender, RoutedEventArgs e)
        {
            MenuItem mi = sender as MenuItem;
            int c = int.Parse(mi.Tag.ToString());
            EQBANK eqbank = new EQBANK();
            // Ten slots are allocated while nrofeq is 5, so slots 5 to 9 are marshalled with
            // default values. The paste side clamps nrofeq to 5, so it never reads them.
            eqbank.eqs = new EQPARAMETER[10];
            int size = Marshal.SizeOf(eqbank);
            eqbank.nrofeq = 5;
            for (int i = 0; i < 5; i++)
            {
                // Each entry's eq is copied in field by field, so later edits to the array do not
                // change the bank already built.
                eqbank.eqs[i] = globaldevicedata.linearrayeqarray[c, i].eq;
            }
            byte[] a = new byte[size];
            MemoryStream s = new MemoryStream(size);
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(eqbank, ptr, true);
            // The structure bytes go to a managed array, then into a stream placed on the
            // clipboard under the bank format; pasteeqbank_Click reverses these steps.
            Marshal.Copy(ptr, a, 0, size);
            s.Write(a, 0, size);
            Clipboard.SetData("LINEARRAYEQFILTERBANK", s);
            Marshal.FreeHGlobal(ptr);
        }

        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Visibility can change before eqfilterbank is assigned, and in that case nothing is
            // wired.
            if (eqfilterbank == null)
            {
                return;
            }
            if ((bool)e.NewValue)
            {
                for (int i = 0; i < eqfilterbank.eqcontrols.Length; i++)
                {
                    // Subscribing on show and unsubscribing on hide means eq_Parameter receives
                    // edits only while this window is visible. Alternating show and hide keeps one
                    // subscription per control.
                    eqfilterbank.eqcontrols[i].Parameter += eq_Parameter;
                    // The Contains check stops repeated showings from adding Allpass more than
                    // once.
                    if (eqfilterbank.eqcontrols[i].eqfilter.Items.Contains("Allpass") == false)
                    {
                        eqfilterbank.eqcontrols[i].eqfilter.Items.Add("Allpass");
                    }
                    eqfilterbank.eqcontrols[i].Format = "LINEARRAYEQ";
                }
                // The width fits five controls, using the second control's left margin for each. A
                // width of 120 and a margin of 10 give 650.
                eqfilterbank.Width = (5.0 * (eqfilterbank.eqcontrols[0].Width + eqfilterbank.eqcontrols[1].Margin.Left));
                {
                    bodeplot.Visibility = eqfilterbank.Visibility = Visibility.Visible;
                    // The plot is switched to this window's data type and output before the
                    // buttons are synced from its settings.
                    bodeplot.Format = DATATYPE.LINEARRAYEQ;
                    bodeplot.ActiveChannel = Channel;
                    // Each radio pair is set as complements from one plot flag, so exactly one of
                    // each pair is checked.
                    rb25db.IsChecked = !bodeplot.Show50db;
                    rb50db.IsChecked = bodeplot.Show50db;
                    magnitudebtn.IsChecked = bodeplot.ShowMagnitude;
                    phasebtn.IsChecked = !bodeplot.ShowMagnitude;
                    resultbtn.IsChecked = bodeplot.ShowResult;
                    sumbtn.IsChecked = bodeplot.ShowSum;
                    includespeakerbtn.IsChecked = bodeplot.ShowSpeaker;
                    includedelaybtn.IsChecked = bodeplot.ShowDelay;
                }
            }
            else
            {
                for (int i = 0; i < eqfilterbank.eqcontrols.Length; i++)
                {
                    eqfilterbank.eqcontrols[i].Parameter -= eq_Parameter;
                }
                // Hidden, unlike Collapsed, keeps the plot's and bank's layout space while they
                // are invisible.
                bodeplot.Visibility = eqfilterbank.Visibility = Visibility.Hidden;
            }
        }
    }
}
