/*
 * Edits the crossover settings of one audio channel at a time through a single XOverControl,
 * keeping a shared device record, a Bode plot and a native device library in step. The host must
 * assign globaldevicedata and bodeplot before Init, Loaded or the visibility handler run, since
 * nearly every method reads them. Edits from the control, from Bode plot notifications and from a
 * clipboard paste follow the same path. Each stores values in globaldevicedata, recomputes
 * coefficients with Parameter at the plot's sample rate, sends them to the device by a native
 * call, then recalculates and redraws the plot curves. Setting Channel only changes which
 * channel's record the control shows and edits.
 */
namespace DSPControllerUI
{
    using System;
    using System.IO;
    using System.Windows.Controls.Primitives;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using System.Windows.Media;
    using System.Windows.Interop;
    using Iris_NetLib.Iris_NetClient;
    using Iris_NetLib.Iris_NetClient.Enum;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Interaction logic for XOverWindow.xaml
    /// </summary>
    public partial class XOverWindow : UserControl
    {
        /// <summary>
        /// Routed commands for copying and pasting a channel's crossover bank, registered with
        /// XOverWindow as owner type; their CanExecute and Executed handlers are the public methods
        /// further down.
        /// </summary>
        public static RoutedCommand CopyXOverFilterBankCommand = new RoutedCommand("CopyXOverFilterBankCommand", typeof(XOverWindow));
        public static RoutedCommand PasteXOverFilterBankCommand = new RoutedCommand("PasteXOverFilterBankCommand", typeof(XOverWindow));

        /// <summary>
        /// Shared device state read and written throughout: mute flags, per-channel crossover
        /// records, the A/B link flag, channel label lists and the native handle hdev passed to
        /// every native call.
        /// </summary>
        public DEVICE globaldevicedata;
        int fingerprint;
        public Bodeplot bodeplot;

        /// <summary>
        /// Holds exactly one control, reused for every channel; its Tag carries the channel index
        /// that the event handlers parse to know which record to edit.
        /// </summary>
        public XOverControl[] xovercontrols = new XOverControl[1];
        /// <summary>
        /// Backing field for Channel; assign through the property so the control, label colour and
        /// plot follow the change.
        /// </summary>
        int channel;

        /// <summary>
        /// Native calls take the device handle, a command code, a channel index, an index argument
        /// (passed 0 by every caller here) and a payload; every caller ignores the returned value.
        /// </summary>
        [DllImport("TGXDSPUI", CallingConvention = CallingConvention.StdCall)]
        //unsigned int WINAPI fnPtrCommand(UIHANDLE h, RS232CMD cmd, unsigned int c, unsigned int idx, XOVEREXPARAMETER* ptr);
        static extern Int32 fnPtrCommand(Int64 h, CMD cmd, int c, int idx, ref DSP.XOVEREXPARAMETER ptr);
        [DllImport("TGXDSPUI", CallingConvention = CallingConvention.StdCall)]
        static extern Int32 fnFloatCommand(Int64 h, CMD cmd, int c, int idx, float val);
        [DllImport("TGXDSPUI", CallingConvention = CallingConvention.StdCall)]
        static extern Int32 fnIntCommand(Int64 h, CMD cmd, int c, int idx, int val);

        /// <summary>
        /// Loads the displayed channel's mute flag and crossover values into the control; mute is
        /// stored as an int, so any nonzero value shows as muted via Convert.ToBoolean.
        /// </summary>
        void ShowSelectedFilter()
        {
            xovercontrols[0].SetMute(Convert.ToBoolean(globaldevicedata.mute[this.Channel]));
            xovercontrols[0].SetParameter(ref globaldevicedata.xoverarray[this.Channel].xoverex);
        }

        /// <summary>
        /// Binds the XAML-named xover1 as the single array entry so the rest of the code can reach
        /// it as xovercontrols[0].
        /// </summary>
        public XOverWindow()
        {
            this.InitializeComponent();
            xovercontrols[0] = xover1;
        }

        /// <summary>
        /// Shows channel 0, recomputes its coefficients at the current sample rate and rebuilds its
        /// plot curves, then syncs the link toggle from the record.
        /// </summary>
        public void Init()
        {
            xovercontrols[0].SetMute(Convert.ToBoolean(globaldevicedata.mute[0]));
            xovercontrols[0].SetParameter(ref globaldevicedata.xoverarray[0].xoverex);

            // The loop bound of 1 covers only channel index 0, matching the single-control layout.
            for (int c = 0; c < 1; c++)
            {

                globaldevicedata.xoverarray[c].Parameter(this.bodeplot.GetSampleRate(),
                    ref globaldevicedata.xoverarray[c].xoverex);

                // Filter point 0 is the high-pass side and 1 the low-pass side, as BodeplotNotify
                // maps them to hpfiltertitle and lpfiltertitle; CalculateFilter0 and
                // CalculateFilter00 then rebuild the channel's further curves from those.
                this.bodeplot.CalculateFilter(DATATYPE.MXOVER, c, 0);
                this.bodeplot.CalculateFilter(DATATYPE.MXOVER, c, 1);
                this.bodeplot.CalculateFilter0(DATATYPE.MXOVER, c);
                this.bodeplot.CalculateFilter00(DATATYPE.MXOVER, c);
            }

            SetXOverLinkData();
        }

        /// <summary>
        /// Only when the tgx flag is set is the caption replaced, using the upper-cased
        /// tgxchannellabel entry for the current channel; otherwise the caption stays as it was,
        /// and the values are reloaded either way.
        /// </summary>
        public void setNrOfChannels()
        {
            if (globaldevicedata.tgx)
            {
                xovercontrols[0].Caption = globaldevicedata.tgxchannellabel[channel].ToUpper();
            }

            ShowSelectedFilter();
        }

        /// <summary>
        /// Starts the channel label green, the same style UpdateLabelColor gives channel 0, and
        /// resyncs the link toggle.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            xovercontrols[0].channellabel.Style = (Style)this.FindResource("GreenLabelStyle");
            SetXOverLinkData();
        }

        /// <summary>
        /// Mirrors xoverlinkAB into the toggle: 0 means unchecked and any other value checked; the
        /// four link markers l1 to l4 are visible only while checked, and Hidden keeps their layout
        /// space.
        /// </summary>
        public void SetXOverLinkData()
        {
            linkbtn.IsChecked = (globaldevicedata.xoverlinkAB == 0) ? false : true;
            l1.Visibility = l2.Visibility = l3.Visibility = l4.Visibility = linkbtn.IsChecked.Value ? Visibility.Visible : Visibility.Hidden;
        }

        /// <summary>
        /// Reverse direction of SetXOverLinkData: stores 1 or 0, updates the markers, then sends
        /// XOVERLINKAB to the device with channel index 0.
        /// </summary>
        private void link_Click(object sender, RoutedEventArgs e)
        {
            globaldevicedata.xoverlinkAB = (linkbtn.IsChecked.Value) ? 1 : 0;
            l1.Visibility = l2.Visibility = l3.Visibility = l4.Visibility = linkbtn.IsChecked.Value ? Visibility.Visible : Visibility.Hidden;
            fnIntCommand(globaldevicedata.hdev, CMD.XOVERLINKAB, 0, 0, globaldevicedata.xoverlinkAB);
        }

        /// <summary>
        /// This toggle and the three below only pass their state to the plot's display flags;
        /// nothing is sent to the device.
        /// </summary>
        private void includespeaker_Click(object sender, RoutedEventArgs e)
        {
            this.bodeplot.ShowSpeaker = includespeakerbtn.IsChecked.Value;
        }

        private void includedelay_Click(object sender, RoutedEventArgs e)
        {
            this.bodeplot.ShowDelay = includedelaybtn.IsChecked.Value;
        }

        private void result_Click(object sender, RoutedEventArgs e)
        {
            this.bodeplot.ShowResult = resultbtn.IsChecked.Value;
        }

        private void sum_Click(object sender, RoutedEventArgs e)
        {
            this.bodeplot.ShowSum = sumbtn.IsChecked.Value;
        }

        /// <summary>
        /// Recomputes channel c's coefficients and curves; the control is refreshed only when c is
        /// the displayed channel. Unlike the edit handlers it neither redraws with UpdatePolyLine0
        /// nor sends anything to the device.
        /// </summary>
        public void FilterUpdated(int c)
        {
            globaldevicedata.xoverarray[c].Parameter((float)this.bodeplot.GetSampleRate(),
                ref this.globaldevicedata.xoverarray[c].xoverex);

            if (c == this.Channel)
            {
                xovercontrols[0].SetParameter(ref globaldevicedata.xoverarray[c].xoverex);
            }

            this.bodeplot.CalculateFilter(DATATYPE.MXOVER, c, 0);
            this.bodeplot.CalculateFilter(DATATYPE.MXOVER, c, 1);
            this.bodeplot.CalculateFilter0(DATATYPE.MXOVER, c);
            this.bodeplot.CalculateFilter00(DATATYPE.MXOVER, c);
        }

        /// <summary>
        /// For HIGHLIGHT, ni.b true gives the filter title the channel label's style (its channel
        /// colour) with black text, false gives BlackLabelStyle with white text; filter points
        /// other than 0 and 1 change nothing. For FREQGAIN the new frequency is read from the
        /// shared record, the coefficients and curves are recomputed, the plot is redrawn and the
        /// record is sent as XOVEREX. Other notification kinds are ignored, and the result is
        /// always 0.
        /// </summary>
        public int BodeplotNotify(Bodeplot.NotifyInfo ni)
        {
            switch (ni.ni)
            {
                case Bodeplot.NOFIFYINFO.HIGHLIGHT:
                    if (ni.b)
                    {
                        switch (ni.filterpoint)
                        {
                            case 0: 
                                xovercontrols[0].hpfiltertitle.Foreground = new SolidColorBrush(Colors.Black);
                                xovercontrols[0].hpfiltertitle.Style = xovercontrols[0].channellabel.Style;
                                break;
                            case 1:
                                xovercontrols[0].lpfiltertitle.Foreground = new SolidColorBrush(Colors.Black);
                                xovercontrols[0].lpfiltertitle.Style = xovercontrols[0].channellabel.Style;
                                break;
                        }
                    }
                    else
                    {
                        switch (ni.filterpoint)
                        {
                            case 0: 
                                xovercontrols[0].hpfiltertitle.Foreground = new SolidColorBrush(Colors.White);
                                xovercontrols[0].hpfiltertitle.Style = (Style)this.FindResource("BlackLabelStyle");
                                break;
                            case 1:
                                xovercontrols[0].lpfiltertitle.Foreground = new SolidColorBrush(Colors.White);
                                xovercontrols[0].lpfiltertitle.Style = (Style)this.FindResource("BlackLabelStyle");
                                break;
                        }
                    }
                    break;

                case Bodeplot.NOFIFYINFO.FREQGAIN:
                    switch (ni.filterpoint)
                    {
                        case 0: 
                            xovercontrols[0].SetHpFreq(globaldevicedata.xoverarray[this.Channel].xoverex.xover.hipass.freq);
                            globaldevicedata.xoverarray[this.Channel].Parameter((float)this.bodeplot.GetSampleRate(), ref this.globaldevicedata.xoverarray[this.Channel].xoverex);
                            this.bodeplot.CalculateFilter(DATATYPE.MXOVER, Channel, 0);
                            break;
                        case 1: 
                            xovercontrols[0].SetLpFreq(globaldevicedata.xoverarray[this.Channel].xoverex.xover.lopass.freq);
                            globaldevicedata.xoverarray[this.Channel].Parameter((float)this.bodeplot.GetSampleRate(), ref this.globaldevicedata.xoverarray[this.Channel].xoverex);
                            this.bodeplot.CalculateFilter(DATATYPE.MXOVER, Channel, 1);
                            break;
                    }
                    // These run for any FREQGAIN filter point, even one matching neither case
                    // above.
                    this.bodeplot.CalculateFilter0(DATATYPE.MXOVER, Channel);
                    this.bodeplot.CalculateFilter00(DATATYPE.MXOVER, Channel);
                    this.bodeplot.UpdatePolyLine0(Channel);
                    fnPtrCommand(globaldevicedata.hdev, CMD.XOVEREX, Channel, 0, ref globaldevicedata.xoverarray[Channel].xoverex);
                    break;
            }
            return 0;
        }

        /// <summary>
        /// The channel comes from the control's Tag, set by BringXOverBankToForeground, so Tag must
        /// hold an integer or Int32.Parse throws. Steps run in order: coefficients, device update,
        /// then recalculation of all curves and a redraw.
        /// </summary>
        private void xover_Parameter(object sender, RoutedEventArgs e)
        {
            XOverParameterEventArgs xp = e as XOverParameterEventArgs;
            XOverControl xo = sender as XOverControl;
            int c = Int32.Parse(xo.Tag.ToString());
            globaldevicedata.xoverarray[c].Parameter((float)this.bodeplot.GetSampleRate(),
                ref xp.xover);
            fnPtrCommand(globaldevicedata.hdev, CMD.XOVEREX, c, 0, ref globaldevicedata.xoverarray[c].xoverex);

            this.bodeplot.CalculateFilter(DATATYPE.MXOVER, c, 0);
            this.bodeplot.CalculateFilter(DATATYPE.MXOVER, c, 1);
            this.bodeplot.CalculateFilter0(DATATYPE.MXOVER, c);
            this.bodeplot.CalculateFilter00(DATATYPE.MXOVER, c);
            this.bodeplot.UpdatePolyLine0(c);
        }

        /// <summary>
        /// Stores the mute as 1 or 0, sends MUTE, then only redraws, with no curve recalculation.
        /// </summary>
        private void xover_MuteChanged(object sender, RoutedEventArgs e)
        {
            XOverParameterEventArgs2 xp = e as XOverParameterEventArgs2;
            XOverControl xo = sender as XOverControl;
            int c = Int32.Parse(xo.Tag.ToString());

            globaldevicedata.mute[c] = Convert.ToInt32(xp.mute);
            fnIntCommand(globaldevicedata.hdev, CMD.MUTE, c, 0, globaldevicedata.mute[c]);

            this.bodeplot.UpdatePolyLine0(c);
        }

        /// <summary>
        /// Stores the trim, sends it as a float with TRIM, then reruns only CalculateFilter0, for
        /// both MXOVER and FIRHEADER data, before redrawing.
        /// </summary>
        private void xover_TrimChanged(object sender, RoutedEventArgs e)
        {
            XOverParameterEventArgs2 xp = e as XOverParameterEventArgs2;
            XOverControl xo = sender as XOverControl;
            int c = Int32.Parse(xo.Tag.ToString());

            globaldevicedata.xoverarray[c].xoverex.trim = xp.trim;
            fnFloatCommand(globaldevicedata.hdev, CMD.TRIM, c, 0, globaldevicedata.xoverarray[c].xoverex.trim);

            this.bodeplot.CalculateFilter0(DATATYPE.MXOVER, c);
            this.bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, c);
            this.bodeplot.UpdatePolyLine0(c);
        }

        /// <summary>
        /// Show50db is true exactly when the 25 dB radio button is unchecked, so the pair of radio
        /// buttons drives one plot flag.
        /// </summary>
        private void db_Click(object sender, RoutedEventArgs e)
        {
            this.bodeplot.Show50db = !(rb25db.IsChecked.Value);
        }

        private void magnitudebtn_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowMagnitude = magnitudebtn.IsChecked.Value;
        }

        /// <summary>
        /// Each channel button carries its index in Tag; assigning it through Channel switches the
        /// displayed channel.
        /// </summary>
        private void channel_Click(object sender, RoutedEventArgs e)
        {
            int ch = Int32.Parse((sender as RadioButton).Tag.ToString());
            Channel = ch;
        }

        /// <summary>
        /// Maps channel index to label colour, for example 3 to YellowLabelStyle; any index outside
        /// 1 to 7, including 0, falls to GreenLabelStyle. FindResource throws if a style key is not
        /// defined.
        /// </summary>
        private void UpdateLabelColor()
        {
            switch (this.Channel)
            {
                case 0:
                default: xovercontrols[0].channellabel.Style = (Style)this.FindResource("GreenLabelStyle"); break;
                case 1: xovercontrols[0].channellabel.Style = (Style)this.FindResource("OrangeLabelStyle"); break;
                case 2: xovercontrols[0].channellabel.Style = (Style)this.FindResource("RedLabelStyle"); break;
                case 3: xovercontrols[0].channellabel.Style = (Style)this.FindResource("YellowLabelStyle"); break;
                case 4: xovercontrols[0].channellabel.Style = (Style)this.FindResource("LightBlueLabelStyle"); break;
                case 5: xovercontrols[0].channellabel.Style = (Style)this.FindResource("MagentaLabelStyle"); break;
                case 6: xovercontrols[0].channellabel.Style = (Style)this.FindResource("WhiteLabelStyle"); break;
                case 7: xovercontrols[0].channellabel.Style = (Style)this.FindResource("GrayLabelStyle"); break;
            }
        }
        /// <summary>
        /// Caption uses the field channel rather than c, so the field must already hold the new
        /// index, as the Channel setter ensures. Tag is set to c before reloading so later edits
        /// from the control target this channel.
        /// </summary>
        public void BringXOverBankToForeground(int c)
        {
            bodeplot.ActiveChannel = c;
            UpdateLabelColor();
            xovercontrols[0].Caption = (globaldevicedata.tgx) ? globaldevicedata.tgxchannellabel[channel].ToUpper() : globaldevicedata.ipxchannellabel[channel].ToUpper();
            xovercontrols[0].Tag = c;
            ShowSelectedFilter();
        }

        /// <summary>
        /// The setter has no range check and runs the full switch even when the value is unchanged.
        /// </summary>
        public int Channel
        {
            get { return channel; }
            set { channel = value; BringXOverBankToForeground(value); }
        }

        /// <summary>
        /// Copy is always enabled; paste below is enabled only when the clipboard holds data in the
        /// "XOVEREX" format that copyxoverbank_Click writes.
        /// </summary>
        public void CopyXOverFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyXOverFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        public void PasteXOverFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = Clipboard.ContainsData("XOVEREX");
        }

        public void PasteXOverFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// Pastes into the channel named by the menu item's Tag: reads the clipboard stream, turns
        /// its bytes back into a XOVEREXPARAMETER through an unmanaged buffer, stores it,
        /// recomputes coefficients, sends it to the device, and redraws.
        /// </summary>
        private void pastexoverbank_Click(object sender, RoutedEventArgs e)
        {
            MenuItem mi = sender as MenuItem;
            int c = int.Parse(mi.Tag.ToString());

            MemoryStream ms = (MemoryStream)Clipboard.GetData("XOVEREX");
            DSP.XOVEREXPARAMETER xoverexparameter = new DSP.XOVEREXPARAMETER();

            // Exactly the struct's marshalled size is read, the same count copyxoverbank_Click
            // writes, so both sides must use the same struct layout.
            int size = Marshal.SizeOf(xoverexparameter);
            byte[] bytes = new byte[size];
            ms.Read(bytes, 0, size);

            // The unmanaged buffer exists only to convert bytes to the struct and is freed as soon
            // as the struct is read out.
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.Copy(bytes, 0, ptr, size);

            xoverexparameter = (DSP.XOVEREXPARAMETER)Marshal.PtrToStructure(ptr, typeof(DSP.XOVEREXPARAMETER));
            Marshal.FreeHGlobal(ptr);

            globaldevicedata.xoverarray[c].xoverex = xoverexparameter;

            globaldevicedata.xoverarray[c].Parameter((float)this.bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[c].xoverex);
            fnPtrCommand(globaldevicedata.hdev, CMD.XOVEREX, c, 0, ref globaldevicedata.xoverarray[c].xoverex);
            globaldevicedata.xoverarray[c].Parameter((float)this.bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[c].xoverex);

            // Only one XOverControl exists, so the visible control is refreshed with the pasted
            // values only when the targeted channel is the displayed one.
            if (c == this.Channel)
            {
                xovercontrols[0].SetParameter(ref globaldevicedata.xoverarray[c].xoverex);
            }

            bodeplot.CalculateFilter(DATATYPE.MXOVER, c, 0);
            bodeplot.CalculateFilter(DATATYPE.MXOVER, c, 1);
            bodeplot.CalculateFilter0(DATATYPE.MXOVER, c);
            bodeplot.CalculateFilter00(DATATYPE.MXOVER, c);
            bodeplot.UpdatePolyLine0(c);
        }

        /// <summary>
        /// Copies the channel's crossover record to the clipboard as raw marshalled bytes in a
        /// MemoryStream under the custom format "XOVEREX"; the data is only meaningful to a reader
        /// with the same struct layout.
        /// </summary>
        private void copyxoverbank_Click(object sender, RoutedEventArgs e)
        {
            MenuItem mi = sender as MenuItem;
            int c = int.Parse(mi.Tag.ToString());

            DSP.XOVEREXPARAMETER xoverexparameter = new DSP.XOVEREXPARAMETER();
            xoverexparameter = globaldevicedata.xoverarray[c].xoverex;
            int size = Marshal.SizeOf(xoverexparameter);
            byte[] bytes = new byte[size];

            MemoryStream ms = new MemoryStream(size);

            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(xoverexparameter, ptr, true);
            Marshal.Copy(ptr, bytes, 0, size);
            Marshal.FreeHGlobal(ptr);
            ms.Write(bytes, 0, size);
            Clipboard.SetData("XOVEREX", ms);
        }

        /// <summary>
        /// Returns early while bodeplot is unassigned. When shown, channel 0 is recomputed, the
        /// plot is switched to the MXOVER format and pointed at the displayed channel, and its
        /// delay options are shown; when hidden, the plot and its delay options are hidden.
        /// </summary>
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (this.bodeplot == null)
            {
                return;
            }
            if ((bool)e.NewValue == true)
            {
                for (int c = 0; c < 1; c++)
                {
                    FilterUpdated(c);
                }
                this.bodeplot.Visibility = Visibility.Visible;
                this.bodeplot.Format = DATATYPE.MXOVER;
                bodeplot.ActiveChannel = this.Channel;

                // Scale and magnitude/phase choices are read from the plot into the buttons,
                // whereas result, sum, speaker and delay go the other way, from the buttons into
                // the plot.
                rb25db.IsChecked = !bodeplot.Show50db;
                rb50db.IsChecked = bodeplot.Show50db;

                magnitudebtn.IsChecked = bodeplot.ShowMagnitude;
                phasebtn.IsChecked = !bodeplot.ShowMagnitude;

                this.bodeplot.ShowResult = resultbtn.IsChecked.Value;
                this.bodeplot.ShowSum = sumbtn.IsChecked.Value;
                this.bodeplot.ShowSpeaker = includespeakerbtn.IsChecked.Value;
                this.bodeplot.ShowDelay = includedelaybtn.IsChecked.Value;

                bodeplot.delayoptions.Visibility = Visibility.Visible;
                bodeplot.SetTempValue();
                bodeplot.SetAllDelays();

                UpdateLabelColor();
            }
            else
            {
                this.bodeplot.Visibility = Visibility.Hidden;
                bodeplot.delayoptions.Visibility = Visibility.Hidden;
            }
        }
    }
}
