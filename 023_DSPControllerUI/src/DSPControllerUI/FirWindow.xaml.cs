/*
 * Runs the FIR page of the DSP UI: eight radio buttons pick an output channel, one FirControl
 * edits that channel, and a shared Bodeplot draws the curves. Edits arrive as routed events from
 * the FirControl, whose Tag holds the channel; each handler stores the value in globaldevicedata,
 * sends it to the device through native calls keyed by globaldevicedata.hdev, then recomputes and
 * redraws that channel on the plot. Setting Channel runs BringFirBankToForeground and
 * FilterUpdated, and showing the control resyncs all eight channels and the plot toggles. Copy and
 * paste move a marshalled MFIRPARAMETER through the clipboard under a custom data format.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Runtime.InteropServices;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for FirWindow.xaml
    /// </summary>
    public partial class FirWindow : UserControl
    {

        /// <summary>
        /// Routed commands owned by FirWindow; their CanExecute and Executed handlers are the
        /// public methods further down.
        /// </summary>
        public static RoutedCommand CopyFirFilterCommand = new RoutedCommand("CopyFirFilterCommand", typeof(FirWindow));
        public static RoutedCommand PasteFirFilterCommand = new RoutedCommand("PasteFirFilterCommand", typeof(FirWindow));

        /// <summary>
        /// The native FIR calls take the device handle, a channel index, a parameter block by ref
        /// and a point count with four arrays of that length, which the code below copies into the
        /// plot's logM, degPh, linM and radPh buffers for the channel.
        /// </summary>
        [DllImport("BELLEVELRemoteAmpsUI", CallingConvention = CallingConvention.StdCall)]
        extern static int GetFirPoints(long h, int chan, ref DSP.MFIRPARAMETER firheader, int points, Double[] l, Double[] ph, Double[] ll, Double[] r);

        [DllImport("BELLEVELRemoteAmpsUI", CallingConvention = CallingConvention.StdCall)]
        extern static int fnIntCommand(long h, CMD cmd, int c, int idx, Int32 val);

        [DllImport("BELLEVELRemoteAmpsUI", CallingConvention = CallingConvention.StdCall)]
        extern static int fnFloatCommand(long h, CMD cmd, int c, int idx, float val);

        [DllImport("BELLEVELRemoteAmpsUI", CallingConvention = CallingConvention.StdCall)]
        extern static int fnPtrCommand(long h, CMD cmd, int c, int idx, ref DSP.FIRHEADER ptr);

        [DllImport("BELLEVELRemoteAmpsUI", CallingConvention = CallingConvention.StdCall)]
        extern static int ExportFir(long h, int chan);

        [DllImport("BELLEVELRemoteAmpsUI", CallingConvention = CallingConvention.StdCall)]
        extern static int ClearFir(long h, int chan, ref DSP.MFIRPARAMETER firheader, int points, Double[] log, Double[] ph, Double[] lin, Double[] r);

        [DllImport("BELLEVELRemoteAmpsUI", CallingConvention = CallingConvention.StdCall)]
        extern static int LoadFirFile(long h, int chan, ref DSP.MFIRPARAMETER firheader, int points, Double[] log, Double[] ph, Double[] lin, Double[] r);

        [DllImport("BELLEVELRemoteAmpsUI", CallingConvention = CallingConvention.StdCall)]
        extern static int CopyPasteFir(long h, int chan, ref DSP.MFIRPARAMETER fir, int copy, int points, Double[] log, Double[] ph, Double[] lin, Double[] r);

        /// <summary>
        /// Shared device state: channel labels, FIR parameters, bypass, mute and trim per channel,
        /// plus the handle hdev passed to every native call; it must be assigned before any handler
        /// runs.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Holds a copy of each channel's FIR header, refreshed for all eight channels whenever the
        /// control becomes visible.
        /// </summary>
        DSP.FIRHEADER[] firheader = new DSP.FIRHEADER[8];

        private Int32 fingerprint;
        /// <summary>
        /// Assigned from outside after construction; handlers use it without a null check, so only
        /// the visibility handler tolerates it being unset.
        /// </summary>
        public Bodeplot bodeplot = null;
        private Int32 channel;

        /// <summary>
        /// Indexed by channel 0 to 7 and filled in the constructor so labels and visibility can be
        /// set in loops.
        /// </summary>
        public RadioButton[] outp = new RadioButton[8];
        /// <summary>
        /// A single editor serves every channel; which channel it edits is carried in its Tag, not
        /// by the array index.
        /// </summary>
        private FirControl[] fircontrols = new FirControl[1];

        public FirWindow()
        {
            InitializeComponent();
            fircontrols[0] = fircontrol1;

            outp[0] = out1;
            outp[1] = out2;
            outp[2] = out3;
            outp[3] = out4;
            outp[4] = out5;
            outp[5] = out6;
            outp[6] = out7;
            outp[7] = out8;
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Labels the channel buttons only when bellevel is set, then hides the buttons past
        /// nrofchannels whatever the device type; with nrofchannels = 4, out5 to out8 are hidden.
        /// </summary>
        public void setNrOfChannels()
        {
            if (globaldevicedata.bellevel)
            {
                for (int i = 0; i < globaldevicedata.nrofchannels; i++)
                {
                    outp[i].Content = globaldevicedata.tgxchannellabel[i].ToUpper();
                }
                // Reading Channel only returns the field, so this updates the caption without
                // triggering a refresh.
                fircontrols[0].Caption = globaldevicedata.tgxchannellabel[Channel].ToUpper();
            }

            for (int i = globaldevicedata.nrofchannels; i < 8; i++)
            {
                outp[i].Visibility = Visibility.Hidden;
            }
        }

        /// <summary>
        /// Copies Marshal.SizeOf(anyType) bytes starting at position into unmanaged memory and
        /// marshals them into a new object of that type.
        /// </summary>
        public static Object RawDeserialize(byte[] rawData, int position, Type anyType)
        {
            int rawsize = Marshal.SizeOf(anyType);
            // Returns null when too few bytes remain; with a 16-byte type, a 20-byte array and
            // position 8, only 12 bytes remain, so the result is null.
            if (rawsize > rawData.Length - position)
            {
                return null;
            }
            IntPtr buffer = Marshal.AllocHGlobal(rawsize);
            Marshal.Copy(rawData, position, buffer, rawsize);
            object retobj = Marshal.PtrToStructure(buffer, anyType);
            Marshal.FreeHGlobal(buffer);
            return retobj;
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
        /// Recomputes channel c's FIR response and combined curve; the editor is refreshed only
        /// when c is the active channel, because it shows just that one.
        /// </summary>
        public void FilterUpdated(int c)
        {
            // Any nonzero firbypass value counts as bypassed.
            bodeplot.CalculateFirFilter((int)(bodeplot.bodeplot.Width), c, !(globaldevicedata.firbypass[c] == 0));
            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, c);
            if (c == Channel)
            {
                fircontrols[0].SetMute(Convert.ToBoolean(globaldevicedata.mute[c]));
                fircontrols[0].SetTrim(globaldevicedata.xoverarray[c].xoverex.trim);
                fircontrols[0].SetParameter(ref globaldevicedata.firparameter[c].header);
                fircontrols[0].SetBypass(Convert.ToBoolean(globaldevicedata.firbypass[c]));
            }
        }

        /// <summary>
        /// Callback from the Bodeplot; it always returns 0.
        /// </summary>
        public int BodeplotNotify(Bodeplot.NotifyInfo ni)
        {
            switch (ni.ni)
            {
                case Bodeplot.NOFIFYINFO.HIGHLIGHT:
                    // While highlighted, the info label takes the plot's color for the active
                    // channel; otherwise it turns transparent.
                    if (ni.b) fircontrols[0].firinfolabel.Background = new SolidColorBrush(bodeplot.GetColor(Channel));
                    else fircontrols[0].firinfolabel.Background = new SolidColorBrush(Colors.Transparent);
                    break;
                // The plot has already written the new values into firparameter for the active
                // channel, so the editor and device are updated from there before the curve is
                // rebuilt.
                case Bodeplot.NOFIFYINFO.FREQGAIN:
                    fircontrols[0].SetParameter(ref globaldevicedata.firparameter[Channel].header);
                    fnPtrCommand(globaldevicedata.hdev, CMD.FIRHEADER, Channel, 0, ref globaldevicedata.firparameter[Channel].header);
                    bodeplot.CalculateFirFilter((int)(bodeplot.bodeplot.Width), Channel, !(globaldevicedata.firbypass[Channel] == 0));
                    bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, Channel);
                    bodeplot.UpdatePolyLine0(Channel);
                    break;
            }
            return 0;
        }

        /// <summary>
        /// Reads the channel from the sender's Tag, which BringFirBankToForeground set, so events
        /// reach the channel the editor was showing.
        /// </summary>
        private void fircontrol_Parameter(object sender, RoutedEventArgs e)
        {
            FirParameterEventArgs eventargs = e as FirParameterEventArgs;
            FirControl parent = sender as FirControl;
            int tag = int.Parse(parent.Tag.ToString());
            int chan = tag;

            // Stores before sending so globaldevicedata stays the source that the redraw and later
            // copy use; the header is sent first, then the bypass flag.
            globaldevicedata.firparameter[chan].header = eventargs.firheader;
            globaldevicedata.firbypass[chan] = eventargs.bypass ? 1 : 0;
            globaldevicedata.firparameter[chan].bypass = globaldevicedata.firbypass[chan];
            fnPtrCommand(globaldevicedata.hdev, CMD.FIRHEADER, chan, 0, ref globaldevicedata.firparameter[chan].header);
            fnIntCommand(globaldevicedata.hdev, CMD.FIRBYPASS, chan, 0, globaldevicedata.firbypass[chan]);
            if (chan == Channel)
                fircontrols[0].SetParameter(ref globaldevicedata.firparameter[chan].header);
            bodeplot.CalculateFirFilter((int)(bodeplot.bodeplot.Width), chan, !(globaldevicedata.firbypass[chan] == 0));
            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, chan);
            bodeplot.UpdatePolyLine0(chan);
        }

        /// <summary>
        /// Makes c the plot's active channel, retags the editor and recolors its label, then
        /// refreshes the curves and controls through FilterUpdated.
        /// </summary>
        public void BringFirBankToForeground(int c)
        {
            bodeplot.ActiveChannel = c;
            // The caption reads the channel field, not c, so it is right only when the field
            // already holds c, as it does when called from the Channel setter.
            fircontrols[0].Caption = globaldevicedata.bellevel == true ? globaldevicedata.tgxchannellabel[channel].ToUpper() : globaldevicedata.ipxchannellabel[channel].ToUpper();
            fircontrols[0].Tag = c; // wichtig wegen Datenzuordnung der Event bei LoadFir, CopyFir etc.
            UpdateLabelColor();
            FilterUpdated(c);
        }

        private void db_Click(object sender, RoutedEventArgs e)
        {
            // The two dB-range radio buttons share this handler; the 50 dB range is on whenever
            // the 25 dB button is not checked.
            bodeplot.Show50db = !rb25db.IsChecked.Value;
        }

        private void magnitudebtn_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowMagnitude = magnitudebtn.IsChecked.Value;
        }

        private void channel_Click(object sender, RoutedEventArgs e)
        {
            // Each channel radio button's Tag holds its zero-based channel index; assigning
            // Channel refreshes the whole page.
            Int32 rb = int.Parse((sender as RadioButton).Tag.ToString());
            Channel = rb;
        }

        /// <summary>
        /// Gives channel 0 to 7 its own label style; any other value falls back to the channel 0
        /// style.
        /// </summary>
        private void UpdateLabelColor()
        {
            switch (Channel)
            {
                case 0:
                    fircontrols[0].channellabel.Style = (Style)(this.FindResource("GreenLabelStyle"));
                    break;
                case 1:
                    fircontrols[0].channellabel.Style = (Style)(this.FindResource("OrangeLabelStyle"));
                    break;
                case 2:
                    fircontrols[0].channellabel.Style = (Style)(this.FindResource("RedLabelStyle"));
                    break;
                case 3:
                    fircontrols[0].channellabel.Style = (Style)(this.FindResource("YellowLabelStyle"));
                    break;
                case 4:
                    fircontrols[0].channellabel.Style = (Style)(this.FindResource("LightBlueLabelStyle"));
                    break;
                case 5:
                    fircontrols[0].channellabel.Style = (Style)(this.FindResource("MagentaLabelStyle"));
                    break;
                case 6:
                    fircontrols[0].channellabel.Style = (Style)(this.FindResource("WhiteLabelStyle"));
                    break;
                case 7:
                    fircontrols[0].channellabel.Style = (Style)(this.FindResource("GrayLabelStyle"));
                    break;
                default:
                    fircontrols[0].channellabel.Style = (Style)(this.FindResource("GreenLabelStyle"));
                    break;
            }
        }

        /// <summary>
        /// Setting the value stores it and then brings that channel's FIR bank forward, so
        /// assignment alone updates plot and editor.
        /// </summary>
        public Int32 Channel
        {
            get
            {
                return channel;
            }
            set
            {
                channel = value;
                BringFirBankToForeground(value);
            }
        }

        public void CopyFirFilterCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyFirFilterCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        public void PasteFirFilterCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Paste is available only while the clipboard holds data in the format that
            // copyfir_Click writes.
            e.CanExecute = Clipboard.ContainsData("TGXFIR");
        }

        public void PasteFirFilterCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// Fills the plot's buffers for chan with the native response; returns false without a
        /// device handle, when the native call returns 0, or when it throws.
        /// </summary>
        private bool GetFirPoints(int chan)
        {
            if (globaldevicedata.hdev == 0)
                return false;

            // One point per pixel of plot width, so a 600-pixel-wide plot yields 600-point arrays.
            Int32 points = (int)bodeplot.bodeplot.Width;
            DSP.PIXELS[] p = bodeplot.GetPixels();

            double[] lm = new double[points];
            double[] degph = new double[points];
            double[] linm = new double[points];
            double[] radph = new double[points];

            try
            {
                if (GetFirPoints(globaldevicedata.hdev, chan, ref globaldevicedata.firparameter[chan], points, lm, degph, linm, radph) != 0)
                {
                    for (int i = 0; i < points; i++)
                    {
                        p[chan].logM[i] = lm[i];
                        p[chan].degPh[i] = degph[i];
                        p[chan].linM[i] = linm[i];
                        p[chan].radPh[i] = radph[i];
                    }

                    return true;
                }
            }
            catch (DllNotFoundException)
            {

            }
            catch (Exception)
            {
                // Any other exception shows an error box before returning false.
                MessageBox.Show("Can not paste Fir!", "Error");
            }

            lm = null;
            degph = null;
            linm = null;
            radph = null;

            return false;
        }

        /// <summary>
        /// Hands the clipboard block to the native call with copy flag 0; the call may change
        /// firparameter, which is then stored for chan and used to refill the plot buffers.
        /// </summary>
        public void PasteFir(ref DSP.MFIRPARAMETER firparameter, int chan)
        {
            Int32 points = (int)bodeplot.bodeplot.Width;
            DSP.PIXELS[] p = bodeplot.GetPixels();

            double[] lm = new double[points];
            double[] degph = new double[points];
            double[] linm = new double[points];
            double[] radph = new double[points];

            // The linear magnitude array starts at 1.0 rather than 0 before the native call fills
            // it.
            for (int i = 0; i < points; i++)
                linm[i] = 1.0;

            CopyPasteFir(globaldevicedata.hdev, chan, ref firparameter, 0, points, lm, degph, linm, radph);
            globaldevicedata.firparameter[chan] = firparameter;

            for (int i = 0; i < points; i++)
            {
                p[chan].logM[i] = lm[i];
                p[chan].degPh[i] = degph[i];
                p[chan].linM[i] = linm[i];
                p[chan].radPh[i] = radph[i];
            }

            // The pasted block, as returned by the native call, is stored for chan, and the
            // control is refreshed from the stored parameters of chan.
            fircontrols[0].SetParameter(ref globaldevicedata.firparameter[chan].header);
            // Recomputes and redraws chan using its stored bypass value, not the bypass carried in
            // the pasted block.
            bodeplot.CalculateFirFilter((int)(bodeplot.bodeplot.Width), chan, !(globaldevicedata.firbypass[chan] == 0));
            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, chan);
            bodeplot.UpdatePolyLine0(chan);
        }

        /// <summary>
        /// Reads one MFIRPARAMETER's worth of bytes from the clipboard stream and pastes it into
        /// the active channel; nothing happens if the clipboard holds no such data.
        /// </summary>
        private void pastefir_Click(object sender, RoutedEventArgs e)
        {
            MemoryStream fir = (MemoryStream)Clipboard.GetData("TGXFIR");
            if (fir == null)
                return;
            DSP.MFIRPARAMETER t = new DSP.MFIRPARAMETER();
            int rawsize = Marshal.SizeOf(t);
            byte[] rawData = new byte[rawsize];
            // Reads from the stream's current position into a byte buffer sized to the struct,
            // which is then marshalled through unmanaged memory.
            fir.Read(rawData, 0, rawsize);
            IntPtr buffer = Marshal.AllocHGlobal(rawsize);
            Marshal.Copy(rawData, 0, buffer, rawsize);
            t = (DSP.MFIRPARAMETER)Marshal.PtrToStructure(buffer, typeof(DSP.MFIRPARAMETER));
            Marshal.FreeHGlobal(buffer);
            PasteFir(ref t, Channel);
        }

        /// <summary>
        /// Serialises the active channel's parameter block into a byte stream on the clipboard, so
        /// pastefir_Click can read it back.
        /// </summary>
        private void copyfir_Click(object sender, RoutedEventArgs e)
        {
            DSP.MFIRPARAMETER t = new DSP.MFIRPARAMETER();
            // The size is taken from a default instance; the struct's marshalled size does not
            // depend on its contents.
            int rawsize = Marshal.SizeOf(t);
            t = globaldevicedata.firparameter[Channel];
            // Stamps in the channel's current bypass so it travels with the copied block.
            t.bypass = globaldevicedata.firbypass[Channel];
            byte[] rawData = new byte[rawsize];
            MemoryStream ms = new MemoryStream(rawsize);
            IntPtr buffer = Marshal.AllocHGlobal(rawsize);
            Marshal.StructureToPtr(t, buffer, true);
            Marshal.Copy(buffer, rawData, 0, rawsize);
            ms.Write(rawData, 0, rawsize);
            Clipboard.SetData("TGXFIR", ms);
            Marshal.FreeHGlobal(buffer);
        }

        /// <summary>
        /// Showing the control recomputes all eight channels, snapshots their headers and makes the
        /// toggles match the plot's current flags; hiding it hides the plot.
        /// </summary>
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (bodeplot == null) return;

            if ((bool)e.NewValue)
            {   // set initial bodeplot values according to the current channel xover parameters
                bodeplot.Visibility = Visibility.Visible;
                for (int i = 0; i < 8; i++)
                {
                    FilterUpdated(i);
                    firheader[i] = globaldevicedata.firparameter[i].header;
                }
                UpdateLabelColor();
                // Switches the shared plot to FIR data before the active channel is set.
                bodeplot.Format = DATATYPE.FIRHEADER;
                bodeplot.ActiveChannel = Channel;

                rb25db.IsChecked = !bodeplot.Show50db;
                rb50db.IsChecked = bodeplot.Show50db;

                magnitudebtn.IsChecked = bodeplot.ShowMagnitude;
                phasebtn.IsChecked = !bodeplot.ShowMagnitude;

                resultbtn.IsChecked = bodeplot.ShowResult;
                sumbtn.IsChecked = bodeplot.ShowSum;
                includespeakerbtn.IsChecked = bodeplot.ShowSpeaker;
                includedelaybtn.IsChecked = bodeplot.ShowDelay;
            }
            else
            {	// make bodeplot invisible
                bodeplot.Visibility = Visibility.Hidden;
            }
        }

        /// <summary>
        /// Clears the FIR on the tagged channel; a nonzero native result means success, and only
        /// then are the returned points copied into the plot buffers and the curves redrawn.
        /// </summary>
        private void fircontrol_ClearFir(object sender, RoutedEventArgs e)
        {
            FirControl parent = sender as FirControl;
            int tag = int.Parse(parent.Tag.ToString()); int chan = tag;
            int points = (Int32)(bodeplot.bodeplot.Width);
            DSP.PIXELS[] p = bodeplot.GetPixels();
            Double[] lm = new Double[points];
            Double[] deg = new Double[points];
            Double[] lin = new Double[points];
            Double[] rad = new Double[points];

            // The linear magnitude array starts at 1.0 before the native call fills it.
            for (int i = 0; i < points; i++)
                lin[i] = 1.0;

            try
            {
                if (ClearFir(globaldevicedata.hdev, chan, ref globaldevicedata.firparameter[chan], points, lm, deg, lin, rad) != 0)
                {
                    for (int i = 0; i < points; i++)
                    {
                        p[chan].logM[i] = lm[i];
                        p[chan].degPh[i] = deg[i];
                        p[chan].linM[i] = lin[i];
                        p[chan].radPh[i] = rad[i];
                    }

                    if (chan == Channel)
                        fircontrols[0].SetParameter(ref globaldevicedata.firparameter[chan].header);
                    bodeplot.CalculateFirFilter((int)(bodeplot.bodeplot.Width), chan, !(globaldevicedata.firbypass[chan] == 0));
                    bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, chan);
                    bodeplot.UpdatePolyLine0(chan);
                }
            }
            catch (Exception)
            {
                // Any exception from the native call shows an error box and leaves the plot
                // unchanged.
                MessageBox.Show("Can not clear Fir!", "Error");
            }
            lm = null;
            deg = null;
            lin = null;
            rad = null;
        }

        /// <summary>
        /// Loads a FIR file into the tagged channel the same way ClearFir does: the native call
        /// updates firparameter by ref and, on a nonzero result, the returned points feed the plot.
        /// </summary>
        private void fircontrol_LoadFir(object sender, RoutedEventArgs e)
        {
            FirControl parent = sender as FirControl;
            int tag = int.Parse(parent.Tag.ToString()); int chan = tag;
            Int32 points = (Int32)(bodeplot.bodeplot.Width);
            DSP.PIXELS[] p = bodeplot.GetPixels();
            Double[] lm = new Double[points];
            Double[] deg = new Double[points];
            Double[] lin = new Double[points];
            Double[] rad = new Double[points];
            for (int i = 0; i < points; i++)
                lin[i] = 1.0;

            try
            {
                if (LoadFirFile(globaldevicedata.hdev, chan, ref globaldevicedata.firparameter[chan], points, lm, deg, lin, rad) != 0)
                {
                    for (int i = 0; i < points; i++)
                    {
                        p[chan].logM[i] = lm[i];
                        p[chan].degPh[i] = deg[i];
                        p[chan].linM[i] = lin[i];
                        p[chan].radPh[i] = rad[i];
                    }

                    // tag and chan hold the same value, so the editor is refreshed only when the
                    // loaded channel is the one it shows.
                    if (tag == Channel)
                        fircontrols[0].SetParameter(ref globaldevicedata.firparameter[chan].header);
                    bodeplot.CalculateFirFilter((int)(bodeplot.bodeplot.Width), chan, !(globaldevicedata.firbypass[chan] == 0));
                    bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, chan);
                    bodeplot.UpdatePolyLine0(chan);
                }
            }
            catch (Exception)
            {
                MessageBox.Show("Can not load Firfile!", "Error");
            }
            lm = null;
            deg = null;
            lin = null;
            rad = null;
        }

        /// <summary>
        /// Exports the tagged channel's FIR through the native library; the return value is ignored
        /// and only an exception shows an error box.
        /// </summary>
        private void fircontrol_ExportFir(object sender, RoutedEventArgs e)
        {
            FirControl parent = sender as FirControl;
            int tag = int.Parse(parent.Tag.ToString()); int chan = tag;
            try
            {
                ExportFir(globaldevicedata.hdev, chan);
            }
            catch
            {
                MessageBox.Show("Can not export to Firfile!", "Error");
            }
        }

        /// <summary>
        /// Stores the new bypass as 0 or 1 and sends it, then rebuilds the FIR curve, whose
        /// calculation depends on the bypass flag.
        /// </summary>
        private void fircontrol_BypassFir(object sender, RoutedEventArgs e)
        {
            FirParameterEventArgs eventargs = e as FirParameterEventArgs;
            FirControl parent = sender as FirControl;
            int tag = int.Parse(parent.Tag.ToString());
            int chan = tag;

            globaldevicedata.firbypass[chan] = Convert.ToInt32(eventargs.bypass);
            fnIntCommand(globaldevicedata.hdev, CMD.FIRBYPASS, chan, 0, globaldevicedata.firbypass[chan]);
            bodeplot.CalculateFirFilter((int)(bodeplot.bodeplot.Width), chan, !(globaldevicedata.firbypass[chan] == 0));
            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, chan);
            bodeplot.UpdatePolyLine0(chan);
        }

        /// <summary>
        /// Stores the trim in the channel's crossover data and sends it as a float command.
        /// </summary>
        private void fircontrol_TrimChanged(object sender, RoutedEventArgs e)
        {
            FirParameterEventArgs eventargs = e as FirParameterEventArgs;
            FirControl parent = sender as FirControl;
            int tag = int.Parse(parent.Tag.ToString());
            int chan = tag;
            globaldevicedata.xoverarray[chan].xoverex.trim = eventargs.trim;

            // Trim mit mxover und firheader kombinieren
            fnFloatCommand(globaldevicedata.hdev, CMD.TRIM, chan, 0, globaldevicedata.xoverarray[chan].xoverex.trim);
            // Both the crossover curve and the FIR combined curve are recomputed, since trim
            // changes each before the line is redrawn.
            bodeplot.CalculateFilter0(DATATYPE.MXOVER, chan);
            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, chan);
            bodeplot.UpdatePolyLine0(chan);
        }

        /// <summary>
        /// Stores mute as 0 or 1, sends it, and recomputes only the combined FIR curve.
        /// </summary>
        private void fircontrol_MuteChanged(object sender, RoutedEventArgs e)
        {
            FirParameterEventArgs eventargs = e as FirParameterEventArgs;
            FirControl parent = sender as FirControl;
            int tag = int.Parse(parent.Tag.ToString());
            int chan = tag;
            globaldevicedata.mute[chan] = Convert.ToInt32(eventargs.mute);
            fnIntCommand(globaldevicedata.hdev, CMD.MUTE, chan, 0, globaldevicedata.mute[chan]);
            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, chan);
            bodeplot.UpdatePolyLine0(chan);
        }

        /// <summary>
        /// The editor's copy and paste events reuse the button handlers, so both always act on the
        /// active Channel rather than on the sender's Tag.
        /// </summary>
        private void fircontrol1_CopyFir(object sender, RoutedEventArgs e)
        {
            copyfir_Click(sender, e);
        }

        private void fircontrol1_PasteFir(object sender, RoutedEventArgs e)
        {
            pastefir_Click(sender, e);
        }
    }
}
