/*
 * Six crossover output channels of a device, each with a high-pass and a low-pass filter, mute and
 * trim, are edited here while the shared DEVICE record (globaldevicedata), the device itself, six
 * XOverControl editors and a Bodeplot are kept in step. An edit coming from an editor, from a drag
 * on the plot or from a clipboard paste follows the same path: it is stored in globaldevicedata,
 * recomputed with Parameter at the plot's sample rate, written with DeviceInterface.DeviceMessage,
 * and then the plot recalculates and redraws. OnTimer polls the device's delaytemp value and
 * reloads every editor when its lParam fingerprint changes. globaldevicedata and bodeplot must be
 * assigned before Init, OnTimer or any handler runs, because none of them checks for null except
 * the visibility handler.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Runtime.InteropServices;
using System.Windows.Controls.Primitives;



namespace DSPControllerUI
{
    public partial class XOverWindow : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Shared device state read and written by every handler; channel numbers 0 to 5 index its
        /// mute and xoverarray arrays.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Channel-selection radio buttons, in the same order as xovercontrols.
        /// </summary>
        public RadioButton[] outp = new RadioButton[6];
        /// <summary>
        /// Per-channel editors, indexed by the same channel number that the XAML Tag values of
        /// editors and menu items resolve to.
        /// </summary>
        public XOverControl[] xovercontrols= new XOverControl[6];
        /// <summary>
        /// Last lParam seen by OnTimer; it starts at 0, so a first call with lParam 0 does not
        /// reload the editors.
        /// </summary>
        private int fingerprint;
        public Bodeplot bodeplot;
        /// <summary>
        /// Backing field of Channel; set it through the property so the plot's active channel
        /// follows.
        /// </summary>
        private int channel;


        //Constructor
        public XOverWindow()
        {
            // Must run before the arrays are filled, since the named elements out1…out6 and
            // xover1…xover6 exist only after it.
            InitializeComponent();

            outp[0] = out1; outp[1] = out2;
            outp[2] = out3; outp[3] = out4;
            outp[4] = out5; outp[5] = out6;

            xovercontrols[0] = xover1; xovercontrols[1] = xover2;
            xovercontrols[2] = xover3; xovercontrols[3] = xover4;
            xovercontrols[4] = xover5; xovercontrols[5] = xover6;
        }


        /// <summary>
        /// Loads the stored settings of all six channels into the editors and the plot; a nonzero
        /// mute entry becomes true through Convert.ToBoolean.
        /// </summary>
        public void Init()
        {
            for (int i = 0; i < 6; i++)
            {
                xovercontrols[i].SetMute(Convert.ToBoolean(globaldevicedata.mute[i]));
                xovercontrols[i].SetParameter(ref globaldevicedata.xoverarray[i].xoverex);
                // Parameter runs with the plot's sample rate before the plot recalculates, the
                // same order every handler here follows.
                globaldevicedata.xoverarray[i].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[i].xoverex);
                // Both filter points (0 and 1) are computed individually, then CalculateFilter0
                // and CalculateFilter00 build the channel-level curves from them.
                bodeplot.CalculateFilter(DATATYPE.MXOVER, i, 0);
                bodeplot.CalculateFilter(DATATYPE.MXOVER, i, 1);
                bodeplot.CalculateFilter0(DATATYPE.MXOVER, i);
                bodeplot.CalculateFilter00(DATATYPE.MXOVER, i);
            }
        }

        /// <summary>
        /// Gives each channel label its own colour style; BodeplotNotify later copies this style
        /// onto a filter title to highlight it in the channel's colour.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // FindResource throws if a style key is not found in the resource lookup.
            xovercontrols[0].channellabel.Style = FindResource("GreenLabelStyle") as Style;
            xovercontrols[1].channellabel.Style = FindResource("OrangeLabelStyle") as Style;
            xovercontrols[2].channellabel.Style = FindResource("RedLabelStyle") as Style;
            xovercontrols[3].channellabel.Style = FindResource("YellowLabelStyle") as Style;
            xovercontrols[4].channellabel.Style = FindResource("LightBlueLabelStyle") as Style;
            xovercontrols[5].channellabel.Style = FindResource("MagentaLabelStyle") as Style;
        }

        /// <summary>
        /// The four toggle handlers below copy a button's state straight into the matching Bodeplot
        /// display flag.
        /// </summary>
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
        /// Timer callback: each call first reads the delaytemp value back from the device, then
        /// reloads the editors only if lParam differs from the previous call.
        /// </summary>
        public Int32 OnTimer(Int32 wParam, Int32 lParam)
        {
            globaldevicedata.mr.request = REQUESTTYPE.READ;
            globaldevicedata.mr.type = MDATATYPE.TYPE_FLOAT;
            globaldevicedata.mr.idc = globaldevicedata.delaytempID;
            // The union moves the float delaytemp through Marshal.WriteInt32 and
            // Marshal.ReadInt32, which only handle Int32, into and out of the unmanaged mr.lParam
            // buffer.
            SingleInt32Union u = new SingleInt32Union();
            u.fval = globaldevicedata.delaytemp;
            Marshal.WriteInt32(globaldevicedata.mr.lParam, u.ival);

            // Only when DeviceMessage returns 1 is the value read back and handed to the plot,
            // which then recomputes every delay.
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr) == 1)
            {
                u.ival = Marshal.ReadInt32(globaldevicedata.mr.lParam);
                globaldevicedata.delaytemp = u.fval;
                bodeplot.temp(u.fval);
                bodeplot.SetAllDelays();
            }

            // Example: with fingerprint 7, a call with lParam 7 returns at once; a call with
            // lParam 8 stores 8 and reloads all six editors, so a later 8 is skipped.
            if (fingerprint == lParam)
                return 0;
            else
            {
                fingerprint = lParam;
                for (int i = 0; i < 6; i++)
                {
                    xovercontrols[i].SetParameter(ref globaldevicedata.xoverarray[i].xoverex);

                    xovercontrols[i].SetMute(Convert.ToBoolean(globaldevicedata.mute[i]));
                }
            }
            return 0;
        }

        /// <summary>
        /// Receives notifications from the plot; filter-point events always apply to the currently
        /// selected Channel, and the result is always 0.
        /// </summary>
        public Int32 BodeplotNotify(Bodeplot.NotifyInfo ni)
        {
            switch (ni.ni)
            {
                case Bodeplot.NOFIFYINFO.HIGHLIGHT:
                    // ni.b true highlights the filter title with black text and the channel's
                    // label style; false restores white text on BlackLabelStyle.
                    if (ni.b)
                    {
                        switch (ni.filterpoint)// HighLight ON/OFF
                        {
                            case (int)Bodeplot.DRAGPICKINDEX.HPF:
                                xovercontrols[Channel].hpfiltertitle.Foreground = new SolidColorBrush(Colors.Black);
                                xovercontrols[Channel].hpfiltertitle.Style = 
                                    xovercontrols[Channel].channellabel.Style;
                                break;

                            case (int)Bodeplot.DRAGPICKINDEX.LPF:
                                xovercontrols[Channel].lpfiltertitle.Foreground = new SolidColorBrush(Colors.Black);
                                xovercontrols[Channel].lpfiltertitle.Style =
                                    xovercontrols[Channel].channellabel.Style;
                                break;
                        }
                    }//if Highlight
                    else
                    {
                        switch (ni.filterpoint)// HighLight ON/OFF
                        {
                            case (int)Bodeplot.DRAGPICKINDEX.HPF:
                                xovercontrols[Channel].hpfiltertitle.Foreground = new SolidColorBrush(Colors.White);
                                xovercontrols[Channel].hpfiltertitle.Style = FindResource("BlackLabelStyle") as Style;
                                break;

                            case (int)Bodeplot.DRAGPICKINDEX.LPF:
                                xovercontrols[Channel].lpfiltertitle.Foreground = new SolidColorBrush(Colors.White);
                                xovercontrols[Channel].lpfiltertitle.Style = FindResource("BlackLabelStyle") as Style;
                                break;
                        }
                    }//else Highlight
                    break;//NOFIFYINFO.HIGHLIGHT

                // A drag on the plot has already changed the frequency in globaldevicedata, so the
                // new value is read from there into the editor before the coefficients are
                // recomputed.
                case Bodeplot.NOFIFYINFO.FREQGAIN:
                    switch (ni.filterpoint)
                    {
                            case (int)Bodeplot.DRAGPICKINDEX.HPF:
                            xovercontrols[Channel].SetHpFreq(globaldevicedata.xoverarray[Channel].xoverex.xover.hipass.freq);
                            globaldevicedata.xoverarray[Channel].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[Channel].xoverex);
                            bodeplot.CalculateFilter(
                                DATATYPE.MXOVER, Channel, (int)Bodeplot.DRAGPICKINDEX.HPF);
                            break;
                            case (int)Bodeplot.DRAGPICKINDEX.LPF:
                            xovercontrols[Channel].SetLpFreq(globaldevicedata.xoverarray[Channel].xoverex.xover.lopass.freq);
                            globaldevicedata.xoverarray[Channel].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[Channel].xoverex);
                            bodeplot.CalculateFilter(
                                DATATYPE.MXOVER, Channel, (int)Bodeplot.DRAGPICKINDEX.LPF);
                        break;
                    }//switch (ni.filterpoint)
                    //MXOVER is changed and calculated.
                    bodeplot.CalculateFilter0(DATATYPE.MXOVER, Channel);
                    bodeplot.CalculateFilter00(DATATYPE.MXOVER, Channel);
                    bodeplot.UpdatePolyLine0(Channel);

                    // The write's return value is not checked here, unlike in the editor handlers.
                    DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.MXOVER,
                            Channel, 0, ref globaldevicedata.xoverarray[Channel].xoverex);
                    break;

                default:
                    break;
            }

            return 0;
        }

        /// <summary>
        /// Handles a filter edit from one editor; the editor's Tag, parsed as an integer, selects
        /// the channel, so a Tag outside 0–5 or not numeric throws.
        /// </summary>
        private void xover_Parameter(Object sender, RoutedEventArgs e)
        {
            XOverParameterEventArgs p = e as XOverParameterEventArgs;
            XOverControl control = sender as XOverControl;
            Int32 number = Int32.Parse(control.Tag.ToString());

            // Parameter is applied to the structure carried in the event arguments; the stored
            // xoverex is what gets written next.
            globaldevicedata.xoverarray[number].Parameter(bodeplot.GetSampleRate(), ref p.xover);
            // When the write returns 1, the editor is reloaded from the stored settings and they
            // are recomputed; the plot is rebuilt either way.
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.MXOVER, number, 0, ref globaldevicedata.xoverarray[number].xoverex) == 1)
            {
                xovercontrols[number].SetParameter(ref globaldevicedata.xoverarray[number].xoverex);
                globaldevicedata.xoverarray[number].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[number].xoverex);
            }
            bodeplot.CalculateFilter(DATATYPE.MXOVER, number, (int)Bodeplot.DRAGPICKINDEX.HPF);
            bodeplot.CalculateFilter(DATATYPE.MXOVER, number, (int)Bodeplot.DRAGPICKINDEX.LPF);
            bodeplot.CalculateFilter0(DATATYPE.MXOVER, number);
            bodeplot.CalculateFilter00(DATATYPE.MXOVER, number);
            bodeplot.UpdatePolyLine0(number);
        }

        /// <summary>
        /// Stores the editor's mute flag as 0 or 1, writes it as PARAMETER.MUTE, and echoes it back
        /// into the editor only when the write returns 1.
        /// </summary>
        private void xover_MuteChanged(Object sender, RoutedEventArgs e)
        {
            XOverParameterEventArgs2 p = e as XOverParameterEventArgs2;

            XOverControl control = sender as XOverControl;

            Int32 number = Int32.Parse(control.Tag.ToString());
            globaldevicedata.mute[number] = Convert.ToInt32(p.mute);
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.MUTE,
                (int)number, 0, ref globaldevicedata.mute[number]) == 1)
            {
                control.SetMute(globaldevicedata.mute[number] == 0 ? false : true);
            }
            // The curve is redrawn even if the write did not return 1.
            bodeplot.UpdatePolyLine0(number);
        }

        /// <summary>
        /// Stores the new trim, writes it as PARAMETER.TRIM, and redisplays it in the editor when
        /// the write returns 1.
        /// </summary>
        private void xover_TrimChanged(Object sender, RoutedEventArgs e)
        {
            XOverParameterEventArgs2 p = e as XOverParameterEventArgs2;

            XOverControl control = sender as XOverControl;

            Int32 number = Int32.Parse(control.Tag.ToString());
            globaldevicedata.xoverarray[number].xoverex.trim = p.trim;

            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.TRIM,
                number, 0, ref globaldevicedata.xoverarray[number].xoverex.trim) == 1)
            {
                control.SetTrim(globaldevicedata.xoverarray[number].xoverex.trim);
            }
            // Trim changes only the channel-level curve, so CalculateFilter0 is rerun for both the
            // MXOVER and FIRHEADER data of this channel, without recomputing the individual filter
            // points.
            bodeplot.CalculateFilter0(DATATYPE.MXOVER, number);
            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, number);
            bodeplot.UpdatePolyLine0(number);
        }

        /// <summary>
        /// Show50db is true whenever the 25 dB radio button is not checked.
        /// </summary>
        private void db_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.Show50db = !rb25db.IsChecked.Value;
        }

        private void magnitudebtn_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowMagnitude = magnitudebtn.IsChecked.Value;
        }


        /// <summary>
        /// The radio button's Tag gives the channel number; assigning the property also moves the
        /// plot's active channel.
        /// </summary>
        private void channel_Click(object sender, RoutedEventArgs e)
        {
            Int32 channel = int.Parse((sender as RadioButton).Tag.ToString());
            Channel = channel;
        }
        public void BringXOverBankToForeground(int c)
        {
            bodeplot.ActiveChannel = c;
            

        }
        /// <summary>
        /// Selected channel; its setter keeps bodeplot.ActiveChannel equal to it, and
        /// BodeplotNotify uses it to choose which editor and record a plot event changes.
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
                BringXOverBankToForeground(value);
            }
        }

        /// <summary>
        /// Routed commands for copying and pasting one channel's crossover bank, owned by
        /// XOverWindow.
        /// </summary>
        public static RoutedCommand CopyXOverFilterBankCommand = new RoutedCommand("CopyXOverFilterBankCommand", typeof(XOverWindow));
        
       

        public static RoutedCommand PasteXOverFilterBankCommand = new RoutedCommand("PasteXOverFilterBankCommand", typeof(XOverWindow));

      public void CopyXOverFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Copy is always available.
            e.CanExecute = true;
        }



        public void CopyXOverFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        public void PasteXOverFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Paste is enabled only while the clipboard holds data in the "XOVEREX" format that
            // copyxoverbank_Click writes.
            e.CanExecute = Clipboard.ContainsData("XOVEREX");
        }



        public void PasteXOverFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            // Marks the command as handled; the paste itself is done in pastexoverbank_Click.
            e.Handled = true;
        }


        /// <summary>
        /// Pastes the clipboard bank into the channel named by the menu item's Tag, reversing
        /// copyxoverbank_Click: exactly Marshal.SizeOf(XOVEREXPARAMETER) bytes are read and turned
        /// back into the structure.
        /// </summary>
        private void pastexoverbank_Click(object sender, RoutedEventArgs e)
        {
            MenuItem mi = sender as MenuItem;
            Int32 no = Int32.Parse(mi.Tag.ToString());
            MemoryStream ms = (MemoryStream)Clipboard.GetData("XOVEREX");
            DSP.XOVEREXPARAMETER dsp = new DSP.XOVEREXPARAMETER();
            Int32 s = Marshal.SizeOf(dsp);
            byte[] rgb = new byte[s];
            ms.Read(rgb, 0, s);

            // The bytes pass through a temporary unmanaged block because PtrToStructure reads from
            // a pointer; the block is freed right after.
            IntPtr q = Marshal.AllocHGlobal(s);
            Marshal.Copy(rgb, 0, q, s);
            dsp = (DSP.XOVEREXPARAMETER)Marshal.PtrToStructure(q, typeof(DSP.XOVEREXPARAMETER));
            Marshal.FreeHGlobal(q);

            // From here the pasted bank follows the same store, recompute, write, refresh and
            // redraw path as an editor change.
            this.globaldevicedata.xoverarray[no].xoverex = dsp;
            globaldevicedata.xoverarray[no].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[no].xoverex);
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.MXOVER, no, 0, ref globaldevicedata.xoverarray[no].xoverex) == 1)
            {
                globaldevicedata.xoverarray[no].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[no].xoverex);
            }
            xovercontrols[no].SetParameter(ref globaldevicedata.xoverarray[no].xoverex);
            bodeplot.CalculateFilter(DATATYPE.MXOVER, no, (int)Bodeplot.DRAGPICKINDEX.HPF);
            bodeplot.CalculateFilter(DATATYPE.MXOVER, no, (int)Bodeplot.DRAGPICKINDEX.LPF);
            bodeplot.CalculateFilter0(DATATYPE.MXOVER, no);
            bodeplot.CalculateFilter00(DATATYPE.MXOVER, no);
            bodeplot.UpdatePolyLine0(no);
        }

        /// <summary>
        /// Copies the bank of the channel named by the menu item's Tag to the clipboard as raw
        /// marshalled bytes in the custom "XOVEREX" format.
        /// </summary>
        private void copyxoverbank_Click(object sender, RoutedEventArgs e)
        {
            MenuItem mi = sender as MenuItem;
            Int32 no = Int32.Parse(mi.Tag.ToString());

            DSP.XOVEREXPARAMETER dsp = new DSP.XOVEREXPARAMETER();
            dsp = globaldevicedata.xoverarray[no].xoverex;

            Int32 s = Marshal.SizeOf(dsp);
            byte[] rgb = new byte[s];

            MemoryStream ms = new MemoryStream(s);
            IntPtr p = Marshal.AllocHGlobal(s);

            // The structure is marshalled into unmanaged memory and copied out, so the stream
            // holds its s-byte native layout, the size paste reads back.
            Marshal.StructureToPtr(dsp, p, true);
            Marshal.Copy(p, rgb, 0, s);
            ms.Write(rgb, 0, s);
            Clipboard.SetData("XOVEREX", ms);
          

            Marshal.FreeHGlobal(p);
        }

        /// <summary>
        /// Keeps the plot and this view in step: does nothing until bodeplot is assigned; on show
        /// it reloads editors and restores plot settings, on hide it collapses the plot.
        /// </summary>
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (bodeplot == null)
                return;
            if ((bool)e.NewValue)
            {
                bodeplot.Visibility = System.Windows.Visibility.Visible;
                for (int i = 0; i < 6; i++)
                {
                    xovercontrols[i].SetParameter(ref globaldevicedata.xoverarray[i].xoverex);
                    xovercontrols[i].SetMute(globaldevicedata.mute[i] == 0 ? false : true);
                }
                // The plot is switched to crossover data and to this view's selected channel
                // before the buttons are synchronised.
                bodeplot.Format = DATATYPE.MXOVER;
                bodeplot.ActiveChannel = Channel;
                // Buttons are set from the plot's current flags, so the view shows the plot's
                // state rather than keeping its own.
                rb25db.IsChecked = !bodeplot.Show50db; rb50db.IsChecked = bodeplot.Show50db;
                magnitudebtn.IsChecked = bodeplot.ShowMagnitude; phasebtn.IsChecked = !bodeplot.ShowMagnitude;
                resultbtn.IsChecked = bodeplot.ShowResult; sumbtn.IsChecked = bodeplot.ShowSum;
                includespeakerbtn.IsChecked = bodeplot.ShowSpeaker;
                includedelaybtn.IsChecked = bodeplot.ShowDelay;
                bodeplot.delayoptions.Visibility = System.Windows.Visibility.Visible;
                bodeplot.SetTempValue();
                bodeplot.SetAllDelays();
            }
            else
            {
                // Hiding collapses both the plot and its delay options so they take no layout
                // space.
                bodeplot.Visibility = System.Windows.Visibility.Collapsed;
                bodeplot.delayoptions.Visibility = System.Windows.Visibility.Collapsed;
            }
        }

    }//class XOverWindow
}//namespace
