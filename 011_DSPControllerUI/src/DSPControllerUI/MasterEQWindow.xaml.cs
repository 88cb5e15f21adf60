/*
 * Edits a per-channel master equalizer made of parametric filters plus two asymmetric filters. It
 * keeps three things in step: the parameter arrays in globaldevicedata, the controls in
 * eqfilterbank and the curves in bodeplot, and it sends each edit to the device through the native
 * fnPtrCommand using the handle hdev. Edits from the filter controls recompute the filter from the
 * sample rate, redraw and then reach the device, while edits dragged on the plot arrive through
 * BodeplotNotify, which reads the arrays, refreshes the controls and writes the device. The
 * Channel property picks which channel the controls show and reloads them whenever it is set.
 * Visibility changes attach and detach the control handlers, and menu handlers copy a channel's
 * bank to the clipboard as a marshalled byte block and paste it into any channel.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Input;
using System.Windows.Media.Animation;
using System.Runtime.InteropServices;
using System.IO;

namespace DSPControllerUI
{
    public partial class MasterEQWindow : UserControl
    {
        
        /// <summary>
        /// Both overloads bind the same native entry point; the ref argument passes the address of
        /// the caller's struct, so the overload is chosen by the struct type handed in, master EQ
        /// or asymmetric EQ. Every call in this class ignores the returned int.
        /// </summary>
        [DllImport("TGXDSPUI")]
        static extern int fnPtrCommand(Int64 h, CMD cmd, Int32 c, Int32 idx, ref DSP.EQPARAMETER ptr);

        [DllImport("TGXDSPUI")]
        static extern int fnPtrCommand(Int64 h, CMD cmd, Int32 c, Int32 idx, ref DSP.ASYMMETRICEQPARAMETER ptr);
        
                
        /// <summary>
        /// Routed commands owned by this control; their Executed handlers below do no copying or
        /// pasting, which happens in copyeqbank_Click and pasteeqbank_Click.
        /// </summary>
        public static RoutedCommand CopyEQFilterBankCommand = new RoutedCommand("CopyEQFilterBankCommand", typeof(MasterEQWindow));
        public static RoutedCommand PasteEQFilterBankCommand = new RoutedCommand("PasteEQFilterBankCommand", typeof(MasterEQWindow));

        /// <summary>
        /// Shared device state: the handle hdev plus mastereqarray and asymmetriceqarray, both
        /// indexed [channel, filter]. Every handler here reads and writes these entries in place.
        /// </summary>
        public DEVICE globaldevicedata;
        int fingerprint = 0;

        public Bodeplot bodeplot;
        public EQFilterBank eqfilterbank;

        /// <summary>
        /// Backing field for Channel; the HIGHLIGHT branch of BodeplotNotify reads it directly to
        /// pick the label color.
        /// </summary>
        private int channel;

        public MasterEQWindow()
        {
            InitializeComponent();         
        }

        public void setNrOfChannels()
        {
            
        }

        /// <summary>
        /// Adjusts each filter-type dropdown: drops "Allpass", puts "LoshelvQ" at position 2 and
        /// "HishelvQ" at position 4, and appends "Notch". Each step first checks whether the item
        /// is already there, so calling this on every channel switch leaves the lists unchanged
        /// after the first call.
        /// </summary>
        void CheckFiltertypes()
        {
            for (int i = 0; i < eqfilterbank.eqcontrols.Length; i++)
            {
                if (eqfilterbank.eqcontrols[i].eqfilter.Items.Contains("Allpass"))
                    eqfilterbank.eqcontrols[i].eqfilter.Items.Remove("Allpass");

                if (!eqfilterbank.eqcontrols[i].eqfilter.Items.Contains("LoshelvQ"))
                    eqfilterbank.eqcontrols[i].eqfilter.Items.Insert(2, "LoshelvQ");

                if (!eqfilterbank.eqcontrols[i].eqfilter.Items.Contains("HishelvQ"))
                    eqfilterbank.eqcontrols[i].eqfilter.Items.Insert(4, "HishelvQ");

                if (!eqfilterbank.eqcontrols[i].eqfilter.Items.Contains("Notch"))
                   eqfilterbank.eqcontrols[i].eqfilter.Items.Add("Notch");                                
            }
        }

        /// <summary>
        /// Nothing happens until eqfilterbank has been assigned; bodeplot is used without a check,
        /// so it must be set at the same time.
        /// </summary>
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (eqfilterbank == null)
                return;

            if ((bool)e.NewValue)
            {
                // Loads the current channel into the controls before the bank and plot are made
                // visible.
                BringEQBankToForeground(Channel);

                // Handlers are added on every show and removed on every hide. Removing with a new
                // delegate works because delegates compare equal by target and method, so
                // subscriptions stay single as long as shows and hides alternate.
                for (int i = 0; i < eqfilterbank.eqcontrols.Length; i++)
                   eqfilterbank.eqcontrols[i].Parameter += new RoutedEventHandler(eq_Parameter);

                // Sizes the bank as twelve control widths, each widened by the left margin of the
                // second control, so at least two eq controls must exist.
                eqfilterbank.Width = 12 * (eqfilterbank.eqcontrols[0].Width + eqfilterbank.eqcontrols[1].Margin.Left);
          
                bodeplot.Visibility = eqfilterbank.Visibility = System.Windows.Visibility.Visible;

                // The plot becomes the master EQ view of the current channel. The scale and
                // magnitude/phase buttons are set from the plot, while the result, sum, speaker
                // and delay settings flow the other way, from the buttons into the plot.
                bodeplot.Format = DATATYPE.MASTEREQ; 
                bodeplot.ActiveChannel = Channel;
                rb25db.IsChecked = !bodeplot.Show50db;
                rb50db.IsChecked = bodeplot.Show50db;
                magnitudebtn.IsChecked = bodeplot.ShowMagnitude;
                phasebtn.IsChecked = !bodeplot.ShowMagnitude;
                bodeplot.ShowResult = resultbtn.IsChecked == true;
                bodeplot.ShowSum = sumbtn.IsChecked == true;
                bodeplot.ShowSpeaker = includespeakerbtn.IsChecked == true;
                bodeplot.ShowDelay = includedelaybtn.IsChecked == true;

                eqfilterbank.asymmetriceqcontrols[0].Parameter += new RoutedEventHandler(asymmetriceq_Parameter);
                eqfilterbank.asymmetriceqcontrols[1].Parameter += new RoutedEventHandler(asymmetriceq_Parameter);
            }
            else
            {
                for (int i = 0; i < eqfilterbank.eqcontrols.Length; i++)
                    eqfilterbank.eqcontrols[i].Parameter -= new RoutedEventHandler(eq_Parameter);

                bodeplot.Visibility = eqfilterbank.Visibility = System.Windows.Visibility.Hidden;
                eqfilterbank.asymmetriceqcontrols[0].Parameter -= new RoutedEventHandler(asymmetriceq_Parameter);
                eqfilterbank.asymmetriceqcontrols[1].Parameter -= new RoutedEventHandler(asymmetriceq_Parameter);
            }
        }

        void UpdateControl(bool forceupdate)
        {                                   
            
        }     
                
        /// <summary>
        /// Recomputes asymmetric filter eq of channel c from its stored parameters at the plot's
        /// sample rate, then refreshes that filter's curve and the channel-level results. It
        /// neither writes the device nor calls UpdatePolyLine0.
        /// </summary>
        public void AsymmetricFilterUpdated(int c, int eq)
        {
            globaldevicedata.asymmetriceqarray[c,eq].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.asymmetriceqarray[c,eq].eq);
            bodeplot.CalculateFilter(DATATYPE.ASYMMETRICEQ, c, eq);
            bodeplot.CalculateFilter0(DATATYPE.ASYMMETRICEQ, c);
            bodeplot.CalculateFilter00(DATATYPE.ASYMMETRICEQ, c);
        }

        /// <summary>
        /// Same as AsymmetricFilterUpdated for master EQ filter eq of channel c: recompute from the
        /// sample rate, then refresh the filter curve and the channel-level results, without
        /// writing the device or redrawing the polyline.
        /// </summary>
        public void FilterUpdated(int c, int eq)
        {
            globaldevicedata.mastereqarray[c, eq].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.mastereqarray[c, eq].eq);
            bodeplot.CalculateFilter(DATATYPE.MASTEREQ, c, eq);
            bodeplot.CalculateFilter0(DATATYPE.MASTEREQ, c);
            bodeplot.CalculateFilter00(DATATYPE.MASTEREQ, c);
        }
        
        /// <summary>
        /// Handles plot events. Filter points below eqcontrols.Length are master EQ filters, and
        /// higher points come in pairs, one pair per asymmetric filter. The method always returns
        /// 0.
        /// </summary>
        public int BodeplotNotify(Bodeplot.NotifyInfo ni)
        {
            switch (ni.ni)
            {
                case Bodeplot.NOFIFYINFO.HIGHLIGHT:
                    if (ni.b == true)
                    {
                        // With ten eq controls, points 0 to 9 address eqcontrols directly.
                        if (ni.filterpoint < eqfilterbank.eqcontrols.Length)
                        {
                            // Highlight color depends on the displayed channel; a channel outside
                            // 0 to 7 leaves the label style unchanged.
                            switch (channel)
                            {
                                case 0: eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("GreenLabelStyle");
                                    break;
                                case 1: eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("OrangeLabelStyle");
                                    break;
                                case 2: eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("RedLabelStyle");
                                    break;
                                case 3: eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("YellowLabelStyle");
                                    break;
                                case 4: eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("LightBlueLabelStyle");
                                    break;
                                case 5: eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("MagentaLabelStyle");
                                    break;
                                case 6: eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("WhiteLabelStyle");
                                    break;
                                case 7: eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("GrayLabelStyle");
                                    break;
                            }
                        }
                        else
                        {
                            // Two plot points share one asymmetric filter: with ten eq controls,
                            // points 10 and 11 give x = 0, and points 12 and 13 give x = 1.
                            var x = (ni.filterpoint - eqfilterbank.eqcontrols.Length) / 2;
                            switch (channel)
                            {
                                case 0:
                                    eqfilterbank.asymmetriceqcontrols[x].eqlabel.Style = (Style)FindResource("GreenLabelStyle");
                                    break;
                                case 1:
                                    eqfilterbank.asymmetriceqcontrols[x].eqlabel.Style = (Style)FindResource("OrangeLabelStyle");
                                    break;
                                case 2:
                                    eqfilterbank.asymmetriceqcontrols[x].eqlabel.Style = (Style)FindResource("RedLabelStyle");
                                    break;
                                case 3:
                                    eqfilterbank.asymmetriceqcontrols[x].eqlabel.Style = (Style)FindResource("YellowLabelStyle");
                                    break;
                                case 4:
                                    eqfilterbank.asymmetriceqcontrols[x].eqlabel.Style = (Style)FindResource("LightBlueLabelStyle");
                                    break;
                                case 5:
                                    eqfilterbank.asymmetriceqcontrols[x].eqlabel.Style = (Style)FindResource("MagentaLabelStyle");
                                    break;
                                case 6:
                                    eqfilterbank.asymmetriceqcontrols[x].eqlabel.Style = (Style)FindResource("WhiteLabelStyle");
                                    break;
                                case 7:
                                    eqfilterbank.asymmetriceqcontrols[x].eqlabel.Style = (Style)FindResource("GrayLabelStyle");
                                    break;
                            }
                        }
                    }
                    else
                    {
                        // Un-highlighting resets the label to BlackLabelStyle whatever the
                        // channel, using the same point-to-control mapping.
                        if (ni.filterpoint < eqfilterbank.eqcontrols.Length)
                            eqfilterbank.eqcontrols[ni.filterpoint].eqlabel.Style = (Style)FindResource("BlackLabelStyle");
                        else
                        {                            
                            var x = (ni.filterpoint - eqfilterbank.eqcontrols.Length) / 2;
                            eqfilterbank.asymmetriceqcontrols[x].eqlabel.Style = (Style)FindResource("BlackLabelStyle");
                        }
                    }
                    break;
                // The new frequency and gain are read from the arrays and rounded to whole hertz
                // by adding 0.5 before truncation, so 999.6 becomes 1000 and 999.4 becomes 999.
                // The full struct is then sent to the device.
                case Bodeplot.NOFIFYINFO.FREQGAIN:                 
                    if (ni.filterpoint < eqfilterbank.eqcontrols.Length)
                    {
                        (eqfilterbank.eqcontrols[ni.filterpoint]).SetFreq((int)(globaldevicedata.mastereqarray[Channel, ni.filterpoint].eq.freq + 0.5));
                        (eqfilterbank.eqcontrols[ni.filterpoint]).SetGain(globaldevicedata.mastereqarray[Channel, ni.filterpoint].eq.gain);
                        fnPtrCommand(globaldevicedata.hdev, CMD.MASTEREQ, Channel, ni.filterpoint, ref globaldevicedata.mastereqarray[Channel, ni.filterpoint].eq);
                    }
                    else
                    {
                        int x = (ni.filterpoint - eqfilterbank.eqcontrols.Length) / 2;
                        // Only freq1 and gain are pushed to the asymmetric control; the whole
                        // struct still goes to the device.
                        eqfilterbank.asymmetriceqcontrols[x].SetFreq1((int)(globaldevicedata.asymmetriceqarray[Channel, x].eq.freq1 + 0.5));
                        eqfilterbank.asymmetriceqcontrols[x].SetGain(globaldevicedata.asymmetriceqarray[Channel, x].eq.gain);
                        fnPtrCommand(globaldevicedata.hdev, CMD.ASYMMETRICEQ, Channel, x, ref globaldevicedata.asymmetriceqarray[Channel, x].eq);
                    }
                    break;
                case Bodeplot.NOFIFYINFO.QUALITY:
                    // The index is taken as filterpoint - 10 here, which matches the other
                    // branches when there are ten eq controls. The parity picks the Q: point 12
                    // gives x = 1, y = 0 and updates quality1, and point 13 gives x = 1, y = 1 and
                    // updates quality2.
                    if (ni.filterpoint < 10)
                    {
                        (eqfilterbank.eqcontrols[ni.filterpoint]).SetQ(globaldevicedata.mastereqarray[Channel, ni.filterpoint].eq.quality);
                        fnPtrCommand(globaldevicedata.hdev, CMD.MASTEREQ, Channel, ni.filterpoint, ref globaldevicedata.mastereqarray[Channel, ni.filterpoint].eq);
                    }
                    else
                    {
                        var x = (ni.filterpoint - 10)/2;
                        var y = (ni.filterpoint - eqfilterbank.eqcontrols.Length)%2;
                        if (y == 0)
                            (eqfilterbank.asymmetriceqcontrols[x]).SetQ1(globaldevicedata.asymmetriceqarray[Channel, x].eq.quality1);                        
                        else
                            (eqfilterbank.asymmetriceqcontrols[x]).SetQ2(globaldevicedata.asymmetriceqarray[Channel, x].eq.quality2);
                        fnPtrCommand(globaldevicedata.hdev, CMD.ASYMMETRICEQ, Channel, x, ref globaldevicedata.asymmetriceqarray[Channel, x].eq);
                    }
                    break;
            }
            return 0;
        }

        /// <summary>
        /// Runs when a master EQ control reports new parameters. The control's Tag holds its filter
        /// index, and the edit always applies to the displayed Channel.
        /// </summary>
        private void eq_Parameter(object sender, RoutedEventArgs e)
        {
            EQParameterEventArgs newparam = e as EQParameterEventArgs;
            EQControl index = sender as EQControl;

            Int32 i = int.Parse(index.Tag.ToString());

            // The device receives the parameters from the event first. The stored filter is then
            // computed from them at the plot's sample rate, and the control is reloaded from the
            // stored values so it shows what was stored.
            fnPtrCommand(globaldevicedata.hdev, CMD.MASTEREQ, Channel, i, ref newparam.eq);
            globaldevicedata.mastereqarray[Channel, i].Parameter(bodeplot.GetSampleRate(), ref newparam.eq);

            eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.mastereqarray[Channel, i].eq);
            // Refreshes the edited filter's curve, then the channel-level results, then redraws
            // the channel's polyline; the per-filter step comes first.
            bodeplot.CalculateFilter(DATATYPE.MASTEREQ, Channel, i);
            bodeplot.CalculateFilter0(DATATYPE.MASTEREQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.MASTEREQ, Channel);
            bodeplot.UpdatePolyLine0(Channel);
        }

        /// <summary>
        /// Asymmetric counterpart of eq_Parameter with the same order: device, stored filter,
        /// control, curves, redraw. The Tag gives the asymmetric index, 0 or 1.
        /// </summary>
        private void asymmetriceq_Parameter(object sender, RoutedEventArgs e)
        {
            AsymmetricEQParameterEventArgs newparam = e as AsymmetricEQParameterEventArgs;
            AsymmetricEQControl index = sender as AsymmetricEQControl;

            Int32 i = int.Parse(index.Tag.ToString());

            fnPtrCommand(globaldevicedata.hdev, CMD.ASYMMETRICEQ, Channel, i, ref newparam.eq);
            globaldevicedata.asymmetriceqarray[Channel, i].Parameter(bodeplot.GetSampleRate(), ref newparam.eq);

            eqfilterbank.asymmetriceqcontrols[i].SetParameter(ref globaldevicedata.asymmetriceqarray[Channel, i].eq);
            bodeplot.CalculateFilter(DATATYPE.ASYMMETRICEQ, Channel, i);
            bodeplot.CalculateFilter0(DATATYPE.ASYMMETRICEQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.ASYMMETRICEQ, Channel);
            bodeplot.UpdatePolyLine0(Channel);
        }

        private void db_Click(object sender, RoutedEventArgs e)
        {
            // Show50db is on unless the 25 dB button is checked.
            bodeplot.Show50db = (bool)rb25db.IsChecked ? false : true;
        }

        private void magnitudebtn_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowMagnitude = (bool)magnitudebtn.IsChecked;
        }

        private void channel_Click(object sender, RoutedEventArgs e)
        {
            // The radio button's Tag holds the channel number; assigning Channel reloads the
            // controls for it.
            int c = int.Parse((sender as RadioButton).Tag.ToString());
            
            Channel = c;            
        }

        /// <summary>
        /// Sets the plot's active channel to c but loads the controls from the Channel property, so
        /// callers must set Channel first; both callers here pass the current Channel. It loads ten
        /// master EQ controls and both asymmetric controls.
        /// </summary>
        public void BringEQBankToForeground(int c)
        {
            bodeplot.ActiveChannel = c;

            CheckFiltertypes();
            for (int i = 0; i < 10; i++)
            {
                eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.mastereqarray[Channel, i].eq);
            }
            eqfilterbank.asymmetriceqcontrols[0].SetParameter(ref globaldevicedata.asymmetriceqarray[Channel, 0].eq);
            eqfilterbank.asymmetriceqcontrols[1].SetParameter(ref globaldevicedata.asymmetriceqarray[Channel, 1].eq);                 
        }
        
        /// <summary>
        /// Asks first, with No as the default button, and stops unless Yes is chosen. Every filter
        /// of the displayed channel then ends with gain 0.
        /// </summary>
        private void eqflat_Click(object sender, RoutedEventArgs e)
        {
            if (MessageBox.Show("All filters will be reset!\nDo you want to continue?", "Flatten EQ", MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) != MessageBoxResult.Yes)
                return;
            
            for (int i = 0; i < 10; i++)
            {
                // Shelving and allpass filters keep their type with gain set to 0; any other type
                // becomes a PEQ with gain 0, so peaks and notches alike turn flat.
                if (globaldevicedata.mastereqarray[Channel, i].eq.type == DSP.FILTERTYPES.LOSHELV 
                   || globaldevicedata.mastereqarray[Channel, i].eq.type == DSP.FILTERTYPES.HISHELV
                   || globaldevicedata.mastereqarray[Channel, i].eq.type == DSP.FILTERTYPES.LOSHELVQ
                   || globaldevicedata.mastereqarray[Channel, i].eq.type == DSP.FILTERTYPES.HISHELVQ
                   || globaldevicedata.mastereqarray[Channel, i].eq.type == DSP.FILTERTYPES.ALLPASS
                   )
                    globaldevicedata.mastereqarray[Channel, i].eq.gain = 0f;
                else
                {
                    globaldevicedata.mastereqarray[Channel, i].eq.type = DSP.FILTERTYPES.PEQ;
                    globaldevicedata.mastereqarray[Channel, i].eq.gain = 0f;
                }

                // Per filter the order is: recompute, refresh control, refresh curve, then send to
                // the device.
                globaldevicedata.mastereqarray[Channel, i].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.mastereqarray[Channel, i].eq);
                eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.mastereqarray[Channel, i].eq);
                bodeplot.CalculateFilter(DATATYPE.MASTEREQ, Channel, i);
                fnPtrCommand(globaldevicedata.hdev, CMD.MASTEREQ, Channel, i, ref globaldevicedata.mastereqarray[Channel, i].eq);
            }

            // The asymmetric filters follow the same rule, with ASYMMETRIC also keeping its type.
            for (int i = 0; i < 2; i++)
            {
                if (globaldevicedata.asymmetriceqarray[Channel, i].eq.type == DSP.FILTERTYPES.LOSHELV
                   || globaldevicedata.asymmetriceqarray[Channel, i].eq.type == DSP.FILTERTYPES.HISHELV
                   || globaldevicedata.asymmetriceqarray[Channel, i].eq.type == DSP.FILTERTYPES.LOSHELVQ
                   || globaldevicedata.asymmetriceqarray[Channel, i].eq.type == DSP.FILTERTYPES.HISHELVQ
                   || globaldevicedata.asymmetriceqarray[Channel, i].eq.type == DSP.FILTERTYPES.ASYMMETRIC
                   || globaldevicedata.asymmetriceqarray[Channel, i].eq.type == DSP.FILTERTYPES.ALLPASS
                   )
                    globaldevicedata.asymmetriceqarray[Channel, i].eq.gain = 0f;
                else
                {
                    globaldevicedata.asymmetriceqarray[Channel, i].eq.type = DSP.FILTERTYPES.PEQ;
                    globaldevicedata.asymmetriceqarray[Channel, i].eq.gain = 0f;
                }

                globaldevicedata.asymmetriceqarray[Channel, i].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.asymmetriceqarray[Channel, i].eq);
                eqfilterbank.asymmetriceqcontrols[i].SetParameter(ref globaldevicedata.asymmetriceqarray[Channel, i].eq);
                bodeplot.CalculateFilter(DATATYPE.ASYMMETRICEQ, Channel, i);
                fnPtrCommand(globaldevicedata.hdev, CMD.ASYMMETRICEQ, Channel, i, ref globaldevicedata.asymmetriceqarray[Channel, i].eq);
            }
            // Channel-level results are refreshed once, after all filters have changed, followed
            // by one redraw.
            bodeplot.CalculateFilter0(DATATYPE.ASYMMETRICEQ, Channel);
            bodeplot.CalculateFilter0(DATATYPE.MASTEREQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.MASTEREQ, Channel);
            bodeplot.UpdatePolyLine0(Channel);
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
        /// Setting the channel stores it and then reloads the controls, the active plot channel and
        /// the filter-type lists; it does not check that the value is within range.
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
                BringEQBankToForeground(value);
            }
        }

        /// <summary>
        /// Copying is always allowed.
        /// </summary>
        public void CopyEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {

        }

        /// <summary>
        /// Pasting is allowed only while the clipboard holds the format written by
        /// copyeqbank_Click.
        /// </summary>
        public void PasteEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = Clipboard.ContainsData("MASTEREQFILTERBANK");
        }

        /// <summary>
        /// Only marks the command handled; the paste itself is done by pasteeqbank_Click.
        /// </summary>
        public void PasteEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// Pastes a bank into the channel named by the menu item's Tag, which may differ from the
        /// displayed channel.
        /// </summary>
        private void pasteeqbank_Click(object sender, RoutedEventArgs e)
        {
            MenuItem mi = sender as MenuItem;
            int c = int.Parse(mi.Tag.ToString());            

            // The clipboard data is expected to be the MemoryStream placed there by
            // copyeqbank_Click under the same format name.
            MemoryStream stream = (MemoryStream)Clipboard.GetData("MASTEREQFILTERBANK");

            DSP.EQSETTING eqset = new DSP.EQSETTING();
            
            // Reads exactly the marshalled size of EQSETTING and turns those bytes back into the
            // struct through a temporary unmanaged buffer, mirroring the layout written on copy.
            Int32 size = Marshal.SizeOf(eqset);
            byte[] array = new byte[size];
            stream.Read(array, 0, size);
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.Copy(array, 0, ptr, size);
            eqset = (DSP.EQSETTING)Marshal.PtrToStructure(ptr, typeof(DSP.EQSETTING));
            Marshal.FreeHGlobal(ptr);

            // At most ten master filters are taken. For example, nrofeq 12 is cut to 10, while
            // nrofeq 4 overwrites only filters 0 to 3 and leaves the others as they were.
            if (eqset.eqbank.nrofeq > 10)
                eqset.eqbank.nrofeq = 10;

            for (int i = 0; i < eqset.eqbank.nrofeq; i++)
            {
                // The target filter is computed from the pasted parameters at the plot's sample
                // rate, then written to the device after its curve is refreshed.
                globaldevicedata.mastereqarray[c, i].Parameter(bodeplot.GetSampleRate(), ref eqset.eqbank.eqs[i]);
                // Controls are refreshed only if the target channel is the one on screen; the
                // curves are recalculated either way.
                if (Channel == c)
                    eqfilterbank.eqcontrols[i].SetParameter(ref globaldevicedata.mastereqarray[c, i].eq);
                bodeplot.CalculateFilter(DATATYPE.MASTEREQ, c, i);
                fnPtrCommand(globaldevicedata.hdev, CMD.MASTEREQ, c, i, ref globaldevicedata.mastereqarray[c, i].eq);
            }

            // Both asymmetric filters are always overwritten, whatever nrofeq says.
            for (int i = 0; i < 2; i++)
            {
                globaldevicedata.asymmetriceqarray[c, i].Parameter(bodeplot.GetSampleRate(), ref eqset.asymmetriceqs[i]);
                if (Channel == c)
                    eqfilterbank.asymmetriceqcontrols[i].SetParameter(ref globaldevicedata.asymmetriceqarray[c, i].eq);
                bodeplot.CalculateFilter(DATATYPE.ASYMMETRICEQ, c, i);
                fnPtrCommand(globaldevicedata.hdev, CMD.ASYMMETRICEQ, c, i, ref globaldevicedata.asymmetriceqarray[c, i].eq);
            }
  
            // Channel-level results and the polyline are refreshed once for the target channel
            // after all filters have been pasted.
            bodeplot.CalculateFilter0(DATATYPE.ASYMMETRICEQ, c);
            bodeplot.CalculateFilter0(DATATYPE.MASTEREQ, c);
            bodeplot.CalculateFilter00(DATATYPE.MASTEREQ, c);
            bodeplot.UpdatePolyLine0(c);
        }

        /// <summary>
        /// Copies all filters of the channel named by the menu item's Tag onto the clipboard in the
        /// format that pasteeqbank_Click reads back.
        /// </summary>
        private void copyeqbank_Click(object sender, RoutedEventArgs e)
        {
            MenuItem mi = sender as MenuItem;            
            int c = int.Parse(mi.Tag.ToString());

            // The bank is always filled with all 10 filters of channel c, plus its 2 asymmetric
            // filters.
            DSP.EQSETTING eqset = new DSP.EQSETTING();
            eqset.eqbank.eqs = new DSP.EQPARAMETER[10];
            eqset.asymmetriceqs = new DSP.ASYMMETRICEQPARAMETER[2];

            // Size is the marshalled layout of EQSETTING, which fixes the number of bytes placed on
            // the clipboard.
            Int32 size = Marshal.SizeOf(eqset);
            // nrofeq is set to 10, so a paste restores all ten master filters.
            eqset.eqbank.nrofeq = 10;
            for (int i = 0; i < 10; i++)
                eqset.eqbank.eqs[i] = globaldevicedata.mastereqarray[c, i].eq;
            for (int i = 0; i < 2; i++)
                eqset.asymmetriceqs[i] = globaldevicedata.asymmetriceqarray[c, i].eq;

            // The struct is marshalled into an unmanaged buffer, copied into a byte array of the
            // marshalled size and written to the stream, so the stream holds exactly the bytes
            // that paste reads.
            byte[] array = new byte[size];
            MemoryStream stream = new MemoryStream(size);            
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(eqset, ptr, true);
            Marshal.Copy(ptr, array, 0, size);
            Marshal.FreeHGlobal(ptr);
            stream.Write(array, 0, size);
            // The format name must match the one checked in PasteEQFilterBankCommandCanExecute and
            // read in pasteeqbank_Click.
            Clipboard.SetData("MASTEREQFILTERBANK", stream);            
        }  
    }

    
}
