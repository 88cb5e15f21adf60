/*
 * A WPF user control that edits the FIR filter of one selected DSP channel and shows its response
 * on a shared Bodeplot. Events from the single embedded FirControl (parameter, bypass, trim, mute,
 * clear, load, export, copy and paste) first update the shared DEVICE record in globaldevicedata.
 * They then push the new value to the device through native TGXDSPUI calls using the hdev handle,
 * and recalculate and redraw that channel on the plot. Setting the Channel property points the
 * FirControl at another channel and refreshes its caption, colour and values. globaldevicedata and
 * bodeplot are public fields assigned from outside, and most handlers dereference them without a
 * null check.
 */
using System;
using System.Windows;
using System.Windows.Controls;

using System.Runtime.InteropServices;
using System.Windows.Media;
using System.Windows.Markup;
using System.Windows.Input;


namespace DSPControllerUI
{
    public partial class FirWindow : System.Windows.Controls.UserControl
    {

        /// <summary>
        /// Routed commands for FIR copy and paste. Copy can always execute, while paste is enabled
        /// only when the clipboard holds the "FIR" format that copyfir_Click writes.
        /// </summary>
        public static RoutedCommand CopyFirFilterCommand = new RoutedCommand("CopyFirFilterCommand", typeof(FirWindow));
        public static RoutedCommand PasteFirFilterCommand = new RoutedCommand("PasteFirFilterCommand", typeof(FirWindow));
       
        /// <summary>
        /// Shared device state whose arrays (firparameter, firbypass, mute, xoverarray, channel
        /// labels) are indexed by channel number. hdev is the native handle passed to every DLL
        /// call, and GetFirPoints treats zero as no device.
        /// </summary>
        public DEVICE globaldevicedata;
        int fingerprint;
        /// <summary>
        /// Plot that owns the per-channel pixel buffers; its inner bodeplot.Width, truncated to
        /// int, is used as the number of curve points.
        /// </summary>
        public Bodeplot bodeplot;
        /// <summary>
        /// Backing field of Channel, the channel currently shown in the single FirControl.
        /// </summary>
        int channel;


        /// <summary>
        /// The curve functions fill four caller-allocated arrays of length points. They are copied
        /// into logM, degPh, linM and radPh, and callers treat a nonzero return as success.
        /// </summary>
        [DllImport("TGXDSPUI", EntryPoint = "GetFirPoints")]
        static extern int GetFirPoints(long h, int chan, ref DSP.MFIRPARAMETER firheader, int points, double[] l, double[] ph, double[] ll, double[] r);
        [DllImport("TGXDSPUI", EntryPoint = "fnIntCommand")]
        static extern int fnIntCommand(long h, CMD cmd, int c, int idx, int val);
        [DllImport("TGXDSPUI", EntryPoint = "fnFloatCommand")]
        static extern int fnFloatCommand(long h, CMD cmd, int c, int idx, float val);
        [DllImport("TGXDSPUI", EntryPoint = "fnPtrCommand")]
        static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref DSP.FIRHEADER ptr);
        [DllImport("TGXDSPUI", EntryPoint = "ExportFir")]
        static extern int ExportFir(long h, int chan);
        [DllImport("TGXDSPUI", EntryPoint = "ClearFir")]
        static extern int ClearFir(long h, int chan, ref DSP.MFIRPARAMETER firheader, int points, double[] log, double[] phase, double[] linm, double[] linp);
        [DllImport("TGXDSPUI", EntryPoint = "LoadFirFile")]
        static extern int LoadFirFile(long h, int chan, ref DSP.MFIRPARAMETER firheader, int points, double[] log, double[] phase, double[] linm, double[] linp);
        [DllImport("TGXDSPUI", EntryPoint = "CopyPasteFir")]
        static extern int CopyPasteFir(long h, int chan, ref DSP.MFIRPARAMETER firheader, int copy, int points, double[] log, double[] phase, double[] linm, double[] linp);
         
        /// <summary>
        /// Both arrays have one element: one FirControl serves every channel, and its Tag carries
        /// the channel it currently shows.
        /// </summary>
        DSP.FIRHEADER[] firheader = new DSP.FIRHEADER[1];
        FirControl[] fircontrols = new FirControl[1];

        public FirWindow()
        {
            InitializeComponent();
            // fircontrol1 is created by InitializeComponent, so this assignment must come after
            // it.
            fircontrols[0] = fircontrol1;
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {

        }


        public void setNrOfChannels()
        { 
       
        }


        /// <summary>
        /// Copies Marshal.SizeOf(anyType) bytes starting at position into unmanaged memory and
        /// marshals them back as a boxed anyType. Returns null when fewer than that many bytes
        /// remain after position.
        /// </summary>
        public static object RawDeserialize(byte[] rawData, int position, System.Type anyType)
        {
           

          // Example: a 40-byte type with rawData.Length 100 and position 70 leaves 30 bytes, fewer
          // than 40, so the method returns null without allocating.
          int rawsize = Marshal.SizeOf(anyType);
          if (rawsize > rawData.Length - position)
             return null;
                   
          // The unmanaged buffer exists only to feed PtrToStructure, which builds a new managed
          // object, so the buffer can be freed before returning.
          IntPtr buffer = Marshal.AllocHGlobal(rawsize);

       
          Marshal.Copy(rawData, position, buffer, rawsize);
          Object retobj = Marshal.PtrToStructure(buffer, anyType);

          // FREE MEMORY
          Marshal.FreeHGlobal(buffer); 
            
          return retobj;


        }

        private void includespeaker_Click(object sender, RoutedEventArgs e)
        {
            // The cast from bool? assumes the toggle is never left in the indeterminate state. The
            // same holds for the other toggle handlers below.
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
        /// Recomputes channel c's FIR curve with the plot width as point count and the bypass flag,
        /// then the combined curve. Only when c is the shown channel does it push mute, trim,
        /// header and bypass into the FirControl. It does not call UpdatePolyLine0.
        /// </summary>
        public void FilterUpdated(int c)
        {

            bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, c, globaldevicedata.firbypass[c] != 0);
            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER,c);

            if (c == Channel)
            {
                fircontrols[0].SetMute(Convert.ToBoolean(globaldevicedata.mute[c]));
                fircontrols[0].SetTrim(globaldevicedata.xoverarray[c].xoverex.trim);
                fircontrols[0].SetParameter(ref globaldevicedata.firparameter[c].header);
                fircontrols[0].SetBypass(Convert.ToBoolean(globaldevicedata.firbypass[c]));
            }
        }


        /// <summary>
        /// Callback from the Bodeplot; every case returns 0. HIGHLIGHT tints the info label with
        /// the channel colour when ni.b is true and clears it otherwise.
        /// </summary>
        public int BodeplotNotify(Bodeplot.NotifyInfo ni)
        {
            switch (ni.ni)
            {
                case Bodeplot.NOFIFYINFO.HIGHLIGHT:
                    
                    if (ni.b == true) { 
                        fircontrols[0].firinfolabel.Background = new System.Windows.Media.SolidColorBrush(bodeplot.GetColor(Channel));
                    }
                    else
                       fircontrols[0].firinfolabel.Background = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Transparent);
                    
                    return 0;
                // FREQGAIN takes firparameter[Channel].header as already changed by the plot: it
                // shows it, sends it to the device, recomputes and redraws.
                case Bodeplot.NOFIFYINFO.FREQGAIN:
                     
                    fircontrols[0].SetParameter(ref globaldevicedata.firparameter[Channel].header);
                    fnPtrCommand(globaldevicedata.hdev, CMD.FIRHEADER, Channel, 0, ref globaldevicedata.firparameter[Channel].header);
                    bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, Channel, globaldevicedata.firbypass[Channel] != 0);
                    bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, Channel);
                    bodeplot.UpdatePolyLine0(Channel);

                    break;
 
            }
            return 0;
        }

        /// <summary>
        /// The channel comes from the FirControl's Tag, which BringFirBankToForeground sets to an
        /// int, so ToString followed by Parse round-trips it. The order is store, send to device,
        /// refresh control, recompute FIR, recompute combined, redraw.
        /// </summary>
        private void fircontrol_Parameter(object sender, RoutedEventArgs e)
        {
            FirParameterEventArgs p = e as FirParameterEventArgs;
            FirControl c = sender as FirControl;
            
            int ch;
         
            ch = Int32.Parse(c.Tag.ToString());
            int i = ch; 

            globaldevicedata.firparameter[i].header = p.firheader;
            fnPtrCommand(globaldevicedata.hdev, CMD.FIRHEADER, i, 0, ref globaldevicedata.firparameter[i].header);
            

            if (i == Channel)
            {
                fircontrols[0].SetParameter(ref globaldevicedata.firparameter[i].header);
            }

            bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width,i,globaldevicedata.firbypass[i] != 0);
            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, i);
            bodeplot.UpdatePolyLine0(i);
        } 

        private void db_Click(object sender, RoutedEventArgs e)
        {
            // The range follows rb25db only: when it is unchecked the plot uses 50 dB.
            bodeplot.Show50db = !(bool)rb25db.IsChecked;
                    
         }

        private void magnitudebtn_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowMagnitude = (bool)magnitudebtn.IsChecked;
        }

        private void channel_Click(object sender, RoutedEventArgs e)
        {


            int ch;
            // Each channel radio button carries its channel number in Tag. Assigning Channel runs
            // the full refresh in BringFirBankToForeground.
            RadioButton button = (RadioButton)sender;
            ch = Int32.Parse(button.Tag.ToString());
            Channel = ch; 
        }

        /// <summary>
        /// Maps channels 1 to 7 to their label styles; channel 0 and any other value get the green
        /// style. FindResource throws if a style key is not in scope.
        /// </summary>
        private void UpdateLabelColor()
        {
            switch (Channel)
            {
                case 0: 
                default:
                    fircontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle");
                    break;
                case 1: 
                    fircontrols[0].channellabel.Style = (Style)FindResource("OrangeLabelStyle");
                    break;
                case 2: 
                    fircontrols[0].channellabel.Style = (Style)FindResource("RedLabelStyle");
                    break;
                case 3:
                    fircontrols[0].channellabel.Style = (Style)FindResource("YellowLabelStyle");
                    break;
                case 4: 
                    fircontrols[0].channellabel.Style = (Style)FindResource("LightBlueLabelStyle");
                    break;
                case 5: 
                    fircontrols[0].channellabel.Style = (Style)FindResource("MagentaLabelStyle");
                    break;
                case 6:
                    fircontrols[0].channellabel.Style = (Style)FindResource("WhiteLabelStyle");
                    break;
                case 7:
                    fircontrols[0].channellabel.Style = (Style)FindResource("GrayLabelStyle");

                    break;
            }

        }
        /// <summary>
        /// Sets the plot's active channel first, then the caption from the TGX or IPX label table,
        /// then Tag so later FirControl events parse this channel. It then sets the label colour
        /// and calls FilterUpdated, which refreshes the control values because c equals Channel
        /// when called from the setter.
        /// </summary>
        public void BringFirBankToForeground(int c)
        {
            bodeplot.ActiveChannel = c;
            fircontrols[0].Caption = globaldevicedata.tgx ? globaldevicedata.tgxchannellabel[channel].ToUpper() : globaldevicedata.ipxchannellabel[channel].ToUpper();
            fircontrols[0].Tag = c;
            UpdateLabelColor();
            FilterUpdated(c);
        }
        
        /// <summary>
        /// The setter refreshes on every assignment, even when the value is unchanged.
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
                BringFirBankToForeground(value);
                
            }
        }

        public void CopyFirFilterCommandCanExecute(object sender,
                                               CanExecuteRoutedEventArgs e)
        {
           
            e.CanExecute = true;
        }

        public void CopyFirFilterCommandExecuted(object sender,
                                                ExecutedRoutedEventArgs e)
        {

            
        }


        public void PasteFirFilterCommandCanExecute(object sender,
                                            CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = Clipboard.ContainsData("FIR");

        }

        public void PasteFirFilterCommandExecuted(object sender,
                                           ExecutedRoutedEventArgs e)
        {

            // Only marks the command handled. Pasting data goes through pastefir_Click from menu
            // items and the FirControl's PasteFir event.
            e.Handled = true;

        }
        /// <summary>
        /// Returns false at once with no device handle. Otherwise it asks the DLL for the curves
        /// and copies them into pixel slot chan only on a nonzero return. A missing DLL is
        /// swallowed silently and other exceptions show a message; both paths return false.
        /// </summary>
        private bool GetFirPoints(int chan)
        {
            if (globaldevicedata.hdev == 0)
            {
                return false;
            }
          
            // Example: a plot 600.7 pixels wide gives 600 points per curve, since the cast
            // truncates.
            int pointsize = (int)bodeplot.bodeplot.Width; // calc. pixels of chart


            DSP.PIXELS[] p = bodeplot.GetPixels();
            double[] out_logmagni = new double[pointsize];
            double[] out_phase = new double[pointsize];
            double[] out_linmagni = new double[pointsize];
            double[] out_radphase = new double[pointsize];
            try
            {
                if (GetFirPoints(globaldevicedata.hdev, Channel, ref globaldevicedata.firparameter[Channel], pointsize, out_logmagni, out_phase, out_linmagni, out_radphase) != 0)
                {
                    for (int k = 0; k < pointsize; k++)
                    {
                        p[chan].logM[k] = out_logmagni[k];
                        p[chan].degPh[k] = out_phase[k];
                        p[chan].linM[k] = out_linmagni[k];
                        p[chan].radPh[k] = out_radphase[k];
                    }

                    return true;
                }
            }
            catch (System.DllNotFoundException)
            {
            }
            catch (System.Exception)
            {
                MessageBox.Show("Can not paste Fir!", "Error");
            }

            out_logmagni = null;
            out_phase = null;
            out_linmagni = null;
            out_radphase = null;

            return false;
        }
        /// <summary>
        /// Sends the given parameters to channel chan through CopyPasteFir with copy = 0, then
        /// copies the returned curves into the bode plot's pixel buffers. The buffers are filled
        /// only when the native call succeeds.
        /// </summary>
        public void PasteFir(ref DSP.MFIRPARAMETER firparameter, int chan)
        {

            int pointsize = (int)bodeplot.bodeplot.Width; // calc. pixels of chart


            DSP.PIXELS[] p = bodeplot.GetPixels();
            double[] out_logmagni = new double[pointsize];
            double[] out_phase = new double[pointsize];
            double[] out_linmagni = new double[pointsize];
            double[] out_radphase = new double[pointsize];

            // Linear magnitude starts at 1 (unity gain) and the other curves at 0 before the
            // native call fills them.
            for (int i = 0; i < pointsize; i++)
            {
                out_linmagni[i] = 1;
            }

            // The curves reach the pixel buffers only on a nonzero return. The control refresh and
            // redraw below run either way.
            if (CopyPasteFir(globaldevicedata.hdev, chan, ref firparameter, 0, pointsize, out_logmagni, out_phase, out_linmagni, out_radphase) != 0)
            for (int i = 0; i < pointsize; i++)
            {
                p[chan].logM[i] = out_logmagni[i];
                p[chan].degPh[i] = out_phase[i];
                p[chan].linM[i] = out_linmagni[i];
                p[chan].radPh[i] = out_radphase[i];
            }

            // update controls 
            if (chan == Channel)
                fircontrols[0].SetParameter(ref globaldevicedata.firparameter[chan].header);
            bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, chan, globaldevicedata.firbypass[chan] != 0);
            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, chan);    // might update filter again! if global settings
            bodeplot.UpdatePolyLine0(chan);

        }
        private void pastefir_Click(object sender, RoutedEventArgs e)
        {
            // The sender is either a MenuItem or the FirControl; both carry the channel number in
            // Tag.
            System.Windows.Controls.MenuItem sb = sender as MenuItem;
            int ch;

            if (sb != null)
                ch = Int32.Parse(sb.Tag.ToString());
            else
            {
                FirControl f = sender as FirControl;
                ch = Int32.Parse(f.Tag.ToString());
            }

            int i = ch;


            // The clipboard object is expected to be the MemoryStream written by copyfir_Click;
            // the method returns when the format is absent.
            System.IO.MemoryStream PasteStream = (System.IO.MemoryStream)Clipboard.GetData("FIR");
            if (PasteStream == null)
                return;

            // The byte count must match the copy side, which uses the same marshalled size of
            // MFIRPARAMETER. If Read returns fewer bytes, the rest of rawData stays zero.
            int size = Marshal.SizeOf(typeof(DSP.MFIRPARAMETER));
            byte[] rawData = new byte[size];

            // Read data in to the raw byte array as per datasize
            PasteStream.Read(rawData, 0, size);

            IntPtr buffer = Marshal.AllocHGlobal(size);
            Marshal.Copy(rawData, 0, buffer, size);

            // The pasted parameters overwrite the channel's stored set before PasteFir sends them
            // to the device by ref.
            globaldevicedata.firparameter[i] = (DSP.MFIRPARAMETER)Marshal.PtrToStructure(buffer, typeof(DSP.MFIRPARAMETER));
            Marshal.FreeHGlobal(buffer);
             
            PasteFir(ref globaldevicedata.firparameter[i], i);
        }

        /// <summary>
        /// Serialises the channel's MFIRPARAMETER into its marshalled byte layout and puts it on
        /// the clipboard under "FIR". pastefir_Click reads it back with the same size.
        /// </summary>
        private void copyfir_Click(object sender, RoutedEventArgs e)
        {
            System.Windows.Controls.MenuItem sb = sender as MenuItem;
            int ch;
            if (sb != null)
                ch = Int32.Parse(sb.Tag.ToString());
            else
            {
                FirControl f = sender as FirControl;
                ch = Int32.Parse(f.Tag.ToString());
            }

            int i = ch;


            DSP.MFIRPARAMETER mf = new DSP.MFIRPARAMETER();


            int size = Marshal.SizeOf(mf);


            mf = globaldevicedata.firparameter[i];
            

            byte[] rawData = new byte[size];

            System.IO.MemoryStream stream = new System.IO.MemoryStream(size);
            IntPtr buffer = Marshal.AllocHGlobal(size);


            // StructureToPtr lays the structure out in unmanaged memory so Marshal.Copy can take
            // its raw bytes.
            Marshal.StructureToPtr(mf, buffer, true);
            Marshal.Copy(buffer, rawData, 0, size);
            Marshal.FreeHGlobal(buffer);
            // Write raw bytes to the stream
            stream.Write(rawData, 0, size);



            Clipboard.SetData("FIR", stream);
        }

        /// <summary>
        /// On show, the control refreshes the channel data, switches the shared plot to FIR format
        /// and active channel, and reads the plot's display flags back into the toggle buttons. On
        /// hide, it hides the shared plot.
        /// </summary>
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (bodeplot == null)
                return;
            if ((bool)e.NewValue == true)
            {
                bodeplot.Visibility = Visibility.Visible;
                // The loop covers index 0 only, matching the one-element firheader and fircontrols
                // arrays.
                for (int i = 0; i < 1; i++)
                {
                    FilterUpdated(i);
                    firheader[i] = globaldevicedata.firparameter[i].header;
                }
                UpdateLabelColor();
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
                bodeplot.Visibility = Visibility.Hidden;

        }

        /// <summary>
        /// Clears the channel through the DLL. firparameter[i] is passed by ref, so the native side
        /// may rewrite it before it is shown. A zero return leaves the plot and control untouched,
        /// and exceptions show a message.
        /// </summary>
        private void fircontrol_ClearFir(object sender, RoutedEventArgs e)
        {
            
            FirControl c = sender as FirControl;

            int ch;

            ch = Int32.Parse(c.Tag.ToString());
            int i = ch;

            int pointsize = (int)bodeplot.bodeplot.Width; // calc. pixels of chart


            DSP.PIXELS[] p = bodeplot.GetPixels();
            double[] out_logmagni = new double[pointsize];
            double[] out_phase = new double[pointsize];
            double[] out_linmagni = new double[pointsize];
            double[] out_radphase = new double[pointsize];

            // Unity linear magnitude and zero elsewhere are the starting values before ClearFir
            // writes the curves.
            for (int k = 0; k < pointsize; k++)
            {
                out_linmagni[k] = 1;
            }

            try
            {                
                if (ClearFir(globaldevicedata.hdev, i, ref globaldevicedata.firparameter[i], pointsize, out_logmagni, out_phase, out_linmagni, out_radphase) != 0)
                {
                    for (int k = 0; k < pointsize; k++)
                    {
                        p[i].logM[k] = out_logmagni[k];
                        p[i].degPh[k] = out_phase[k];
                        p[i].linM[k] = out_linmagni[k];
                        p[i].radPh[k] = out_radphase[k];
                    }

                    // update controls 
                    if (i == Channel)
                    {
                        fircontrols[0].SetParameter(ref globaldevicedata.firparameter[i].header);
                    }
                    bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, i, globaldevicedata.firbypass[i] != 0);
                    bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, i);    // might update filter again! if global settings
                    bodeplot.UpdatePolyLine0(i); 
                    
                }
            } 
            catch (System.Exception)
            {
                MessageBox.Show("Can not clear Fir!", "Error");
            }

            out_logmagni = null;
            out_phase = null;
            out_linmagni = null;
            out_radphase = null;

        }

        /// <summary>
        /// Loads a FIR through the native LoadFirFile, which receives no file name from here. On
        /// success it copies the curves, refreshes the control if this is the shown channel, and
        /// recomputes and redraws; exceptions show a message.
        /// </summary>
        private void fircontrol_LoadFir(object sender, RoutedEventArgs e)
        {
            FirControl c = sender as FirControl;
            int ch;

            ch = Int32.Parse(c.Tag.ToString());
            int i = ch;

            int pointsize = (int)bodeplot.bodeplot.Width; // calc. pixels of chart


            DSP.PIXELS[] p = bodeplot.GetPixels();
            double[] logmag = new double[pointsize];
            double[] phase = new double[pointsize];
            double[] linmag = new double[pointsize];
            double[] radphase = new double[pointsize];

            for (int k = 0; k < pointsize; k++)
            {
                linmag[k] = 1;
            }
            try { 
                if (LoadFirFile(globaldevicedata.hdev, i, ref globaldevicedata.firparameter[i], pointsize, logmag, phase, linmag, radphase) != 0)
                {
                    for (int k = 0; k < pointsize; k++)
                    {
                        p[i].logM[k] = logmag[k];
                        p[i].degPh[k] = phase[k];
                        p[i].linM[k] = linmag[k];
                        p[i].radPh[k] = radphase[k];
                    }

                    // update controls 
                    if (ch == Channel)
                    {
                        fircontrols[0].SetParameter(ref globaldevicedata.firparameter[i].header);
                    }
                    bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, i, globaldevicedata.firbypass[i] != 0);
                    bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, i);    // might update filter again! if global settings
                    bodeplot.UpdatePolyLine0(i);
                }

            }
            catch (System.Exception)
            {
                MessageBox.Show("Can not load Firfile!", "Error");
            }

            logmag = null;
            phase = null;
            linmag = null;
            radphase = null;
        }


        /// <summary>
        /// The ExportFir return value is ignored, so only a thrown exception produces the error
        /// message.
        /// </summary>
        private void fircontrol_ExportFir(object sender, RoutedEventArgs e)
        {
            FirControl c = sender as FirControl;
            int ch;

            ch = Int32.Parse(c.Tag.ToString());
            int i = ch;

            try  
            { 
                ExportFir(globaldevicedata.hdev, i);
            } catch {
                MessageBox.Show("Can not export to Firfile!", "Error");
            }
        }

        /// <summary>
        /// Stores the bypass flag as 0 or 1 and sends it as FIRBYPASS. The flag is then passed to
        /// CalculateFirFilter before the combined curve is rebuilt.
        /// </summary>
        private void fircontrol_BypassFir(object sender, RoutedEventArgs e)
        {
            FirParameterEventArgs p = e as FirParameterEventArgs;
            FirControl c = sender as FirControl;

            int ch;

            ch = Int32.Parse(c.Tag.ToString());
            int i = ch;

            globaldevicedata.firbypass[i] = Convert.ToInt32(p.bypass);
            fnIntCommand(globaldevicedata.hdev, CMD.FIRBYPASS, i, 0, globaldevicedata.firbypass[i]);

            bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, i, globaldevicedata.firbypass[i] != 0);
            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, i);
            bodeplot.UpdatePolyLine0(i);
        }

        /// <summary>
        /// Trim lives in the channel's crossover record, not the FIR parameters. It is sent as a
        /// float TRIM command, and both the MXOVER and FIRHEADER combined curves are recomputed
        /// without calling CalculateFirFilter.
        /// </summary>
        private void fircontrol_TrimChanged(object sender, RoutedEventArgs e)
        {
            FirParameterEventArgs p = e as FirParameterEventArgs;
            FirControl c = sender as FirControl;

            int ch;

            ch = Int32.Parse(c.Tag.ToString());
            int i = ch;


            globaldevicedata.xoverarray[i].xoverex.trim = p.trim;

            fnFloatCommand(globaldevicedata.hdev, CMD.TRIM, i, 0, globaldevicedata.xoverarray[i].xoverex.trim);

            bodeplot.CalculateFilter0(DATATYPE.MXOVER, i);   // might update filter again! if global settings
            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, i);   // might update filter again! if global settings
            bodeplot.UpdatePolyLine0(i);

        }

        /// <summary>
        /// Mute is stored as 0 or 1 and sent as MUTE. Only the combined FIR curve is recomputed
        /// before redrawing.
        /// </summary>
        private void fircontrol_MuteChanged(object sender, RoutedEventArgs e)
        {
            FirParameterEventArgs p = e as FirParameterEventArgs;
            FirControl c = sender as FirControl;

            int ch;

            ch = Int32.Parse(c.Tag.ToString());
            int i = ch;

            globaldevicedata.mute[i] = Convert.ToInt32(p.mute);


            fnIntCommand(globaldevicedata.hdev, CMD.MUTE, i, 0, globaldevicedata.mute[i]);

            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, i);   // might update filter again! if global settings
            bodeplot.UpdatePolyLine0(i);
        }

        /// <summary>
        /// The FirControl copy and paste events reuse the menu handlers; since the sender is a
        /// FirControl, they take its Tag branch.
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
