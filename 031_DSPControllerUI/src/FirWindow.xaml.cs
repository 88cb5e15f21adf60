/*
 * Shows six FIR channel panels next to a shared Bodeplot and keeps them in step with the
 * per-channel FIR header, mute, bypass and trim values in the DEVICE record `globaldevicedata`. An
 * edit in a panel is stored in that record and sent to the device through
 * DeviceInterface.DeviceMessage or a native DeviceLibrary call. The plot then rebuilds that
 * channel with CalculateFirFilter, CalculateFilter0 and UpdatePolyLine0, in that order. OnTimer
 * and the visibility handler pull device state back into the panels, and copy/paste carries a
 * whole FIRPARAMETER through the clipboard as marshalled bytes under the "FIR" format. Most
 * handlers dereference `globaldevicedata` and `bodeplot` without checks, so the host has to assign
 * both before events arrive.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Input;
using DSPControllerUI;
using DSP;


namespace DSPControllerUI
{
    public partial class FirWindow : UserControl
    {
        /// <summary>
        /// Shared device state, indexed by channel 0–5 in every handler here; handlers write into
        /// it before sending it to the device, so it always holds the last value the UI requested.
        /// </summary>
        public DEVICE globaldevicedata;

        /// <summary>
        /// Change stamp from the last OnTimer call; while the stamp passed in stays the same, the
        /// panels are not refreshed.
        /// </summary>
        private int fingerprint;
        public Bodeplot bodeplot;
        public static RoutedCommand CopyFirFilterCommand = new RoutedCommand("CopyFirFilterCommand",typeof(FirWindow));
        public static RoutedCommand PasteFirFilterCommand = new RoutedCommand("PasteFirFilterCommand", typeof(FirWindow));
        /// <summary>
        /// Backing field for Channel; set it through the property so the plot's active channel
        /// follows.
        /// </summary>
        private int channel;

        /// <summary>
        /// Per-channel cache of the header for which the plot last recalculated the FIR curve in
        /// Window_IsVisibleChanged; a header that differs from its cache entry triggers a
        /// recalculation on the next show.
        /// </summary>
        private FIRHEADER[] firheader = new FIRHEADER[6];
        
        public RadioButton[] outp = new RadioButton[6];

        private FirControl[] fircontrols = new FirControl[6];

        public FirWindow()
        {
            this.InitializeComponent();

            // Array index is the channel number: handlers parse a panel's Tag and use it as an
            // index into these arrays and the device record, so each Tag must equal the panel's
            // position here.
            fircontrols[0] = fircontrol1;
            fircontrols[1] = fircontrol2;
            fircontrols[2] = fircontrol3;
            fircontrols[3] = fircontrol4;
            fircontrols[4] = fircontrol5;
            fircontrols[5] = fircontrol6;

            outp[0] = out1;
            outp[1] = out2;
            outp[2] = out3;
            outp[3] = out4;
            outp[4] = out5;
            outp[5] = out6;
        }

        private void UserControl_Loaded(Object sender, RoutedEventArgs e)
        {
            // Colours are assigned on Loaded, when resource lookup through the element tree works;
            // FindResource throws if a style key is not found.
            fircontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle");
            fircontrols[1].channellabel.Style = (Style)FindResource("OrangeLabelStyle");
            fircontrols[2].channellabel.Style = (Style)FindResource("RedLabelStyle");
            fircontrols[3].channellabel.Style = (Style)FindResource("YellowLabelStyle");
            fircontrols[4].channellabel.Style = (Style)FindResource("LightBlueLabelStyle");
            fircontrols[5].channellabel.Style = (Style)FindResource("MagentaLabelStyle");
        }

        /// <summary>
        /// Reads one marshalled structure from `rawData` at `position` by copying Marshal.SizeOf
        /// bytes into unmanaged memory and converting them back. If fewer bytes remain it returns
        /// null: a 40-byte struct read at position 70 of a 100-byte array finds 30 bytes and gives
        /// null.
        /// </summary>
        public static object RawDeserialize(byte[] rawData, int position, Type anyType)
        {
            int rawsize = Marshal.SizeOf(anyType);
            if (rawsize > rawData.Length - position)
            {
                return null;
            }
            IntPtr buffer = Marshal.AllocHGlobal(rawsize);
            Marshal.Copy(rawData, position, buffer, rawsize);
            Object retobj = Marshal.PtrToStructure(buffer, anyType);
            Marshal.FreeHGlobal(buffer);
            return retobj;
        }

        private void includespeaker_Click(Object sender, RoutedEventArgs e)
        {
            // Each display toggle copies its button's checked state into the matching plot flag;
            // Window_IsVisibleChanged later sets the buttons back from these flags.
            bodeplot.ShowSpeaker = includespeakerbtn.IsChecked.Value;
        }
        private void includedelay_Click(Object sender, RoutedEventArgs e)
        {
            bodeplot.ShowDelay = includedelaybtn.IsChecked.Value;
        }

        private void result_Click(Object sender, RoutedEventArgs e)
        {
            bodeplot.ShowResult = resultbtn.IsChecked.Value;
        }

        private void sum_Click(Object sender, RoutedEventArgs e)
        {
            bodeplot.ShowSum = sumbtn.IsChecked.Value;
        }

        /// <summary>
        /// `wParam` is not read; `lParam` acts as a change stamp, and only a new value pushes mute,
        /// trim, FIR header and bypass of all six channels into the panels. The plot curves are not
        /// recalculated here.
        /// </summary>
        public int OnTimer(int wParam, int lParam)
        {
            if (fingerprint == lParam)
            {
                return (0);
            }
            fingerprint = lParam;

            for (int i = 0; i < 6; i++)
            {
                fircontrols[i].SetMute(Convert.ToBoolean(globaldevicedata.mute[i]));
                fircontrols[i].SetTrim(globaldevicedata.xoverarray[i].xoverex.trim);
                fircontrols[i].SetParameter(ref globaldevicedata.firparameter[i].firheader);
                fircontrols[i].SetBypass(Convert.ToBoolean(globaldevicedata.firbypass[i]));
            }
            
            return 0;
        }
       
        /// <summary>
        /// Callback from the plot, always applied to the current Channel. HIGHLIGHT paints the
        /// channel's info label in the plot colour when `ni.b` is true and clears it otherwise.
        /// FREQGAIN follows a header change made on the plot: the panel shows the new header, the
        /// header is written, and the curve is rebuilt.
        /// </summary>
        public int BodeplotNotify(Bodeplot.NotifyInfo ni)
        {
            switch (ni.ni)
            {
                case Bodeplot.NOFIFYINFO.HIGHLIGHT:
                    if (ni.b)
                    {
                        fircontrols[Channel].firinfolabel.Background = new SolidColorBrush(bodeplot.GetColor(Channel));
                    }
                    else
                    {
                        fircontrols[Channel].firinfolabel.Background = new SolidColorBrush(Colors.Transparent);
                    }
                        break;
                case Bodeplot.NOFIFYINFO.FREQGAIN:
                    fircontrols[Channel].SetParameter(ref globaldevicedata.firparameter[Channel].firheader);
                    // The header goes by ref, so the device call can change it; a result of 1
                    // makes the panel show the header as it stands after the call.
                    if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE,
                        DATATYPE.FIRHEADER, Channel, 0, ref globaldevicedata.firparameter[Channel].firheader) == 1)
                    {
                        fircontrols[Channel].SetParameter(ref globaldevicedata.firparameter[Channel].firheader);
                    }
                    
                    // Point count is the plot width in pixels, and a nonzero bypass entry becomes
                    // true; this three-step recalculation is repeated in every handler that
                    // changes FIR data.
                    bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, Channel, 
                        globaldevicedata.firbypass[Channel] == 0 ? false : true);
                    bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, Channel);
                    bodeplot.UpdatePolyLine0(Channel);
                    break;
                default:
                    break;
            }
            return 0;
        }

        /// <summary>
        /// Takes the channel from the panel's Tag and the new header from the event args, stores
        /// the header, and writes it; here any nonzero result refreshes the panel, where other
        /// handlers test for exactly 1.
        /// </summary>
        private void fircontrol_Parameter(Object sender, RoutedEventArgs e)
        {
            FirParameterEventArgs data = e as FirParameterEventArgs;
            FirControl fircontrol = sender as FirControl;
            int chan = Int32.Parse(fircontrol.Tag.ToString());

            int i = chan;
            globaldevicedata.firparameter[i].firheader = data.firheader;
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE,
                DATATYPE.FIRHEADER, i, 0,
                ref globaldevicedata.firparameter[i].firheader) != 0)
            {
                fircontrols[i].SetParameter(ref globaldevicedata.firparameter[i].firheader);
            }
            bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, i,
                globaldevicedata.firbypass[i] == 0 ? false : true);
            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, i);
            bodeplot.UpdatePolyLine0(i);
        }

        private void db_Click(Object sender, RoutedEventArgs e)
        {
            bodeplot.Show50db = !rb25db.IsChecked.Value;
        }

        private void magnitudebtn_Click(Object sender, RoutedEventArgs e)
        {
            bodeplot.ShowMagnitude = magnitudebtn.IsChecked.Value;
        }

        /// <summary>
        /// Radio buttons carry the channel number in their Tag; assigning Channel also moves the
        /// plot's active channel.
        /// </summary>
        private void channel_Click(Object sender, RoutedEventArgs e)
        {
            int chan = Int32.Parse(((RadioButton)sender).Tag.ToString());
            Channel = chan;
        }

        public void BringFirBankToForeground(int c)
        {
           bodeplot.ActiveChannel = c;
        }

        #region "channel"
        /// <summary>
        /// The setter forwards every assignment to the plot, even when the value does not change.
        /// </summary>
        public int Channel
        {
            get { return this.channel; }
            set
            {
                this.channel = value;
                BringFirBankToForeground(value);
            }
        }
        #endregion "channel"

        public void CopyFirFilterCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyFirFilterCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        public void PasteFirFilterCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Paste is enabled only when the clipboard holds data in the "FIR" format, the format
            // copyfir_Click writes.
            e.CanExecute = Clipboard.ContainsData("FIR") ? true : false;
        }

        public void PasteFirFilterCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// Asks the native library for `count` response points of one channel, where count is the
        /// plot width, and on a nonzero result copies them into that channel's logM, degPh, linM
        /// and radPh pixel buffers. It returns false for a zero device handle, a zero result or any
        /// exception. A missing DeviceLibrary is swallowed silently, while other exceptions show a
        /// message box.
        /// </summary>
        private Boolean GetFirPoints(int chan)
        {
            if (globaldevicedata.hdev == 0)
            {
                // something went very wrong?!
                return false;
            }

            int count = (int)bodeplot.bodeplot.Width;

            PIXELS[] pixel = bodeplot.GetPixels();
            double[] pl = new double[count];
            double[] pp = new double[count];
            double[] ql = new double[count];
            double[] qq = new double[count];

            try
            {
                if (GetFirPoints(globaldevicedata.hdev, chan, ref globaldevicedata.firparameter[chan].firheader, count, pl, pp, ql, qq) != 0)
                {
                    for (int m = 0; m < count; m++)
                    {
                        pixel[chan].logM[m] = pl[m];
                        pixel[chan].degPh[m] = pp[m];
                        pixel[chan].linM[m] = ql[m];
                        pixel[chan].radPh[m] = qq[m];
                    }
                    return true;
                }
            }
            catch (System.DllNotFoundException)
            {
            }
            catch (Exception)
            {
                MessageBox.Show("Can not paste Fir!", "Error");
            }

            pl = null;
            pp = null;
            ql = null;
            qq = null;

            return false;
        }

        /// <summary>
        /// Sends a full FIRPARAMETER for `chan` as a FUNCTION request through the shared `mr`
        /// record, using the channel's firID as the target. It then stores the parameter locally
        /// and rebuilds the curve. `mr.lParam` must already point to unmanaged memory of at least
        /// Marshal.SizeOf(firparameter) bytes. The device result is not checked, so the local copy
        /// is replaced even if the send fails.
        /// </summary>
        public void PasteFir(ref FIRPARAMETER firparameter,int chan)
        {
            globaldevicedata.mr.request = REQUESTTYPE.WRITE;
            globaldevicedata.mr.type = MDATATYPE.TYPE_FIR;
            globaldevicedata.mr.idc = globaldevicedata.firID[chan];

            int size = System.Runtime.InteropServices.Marshal.SizeOf(firparameter);
            // With fDeleteOld set to true, Marshal first releases any reference-type fields held
            // by the structure already at that address, then writes the new one.
            System.Runtime.InteropServices.Marshal.StructureToPtr(firparameter, globaldevicedata.mr.lParam, true);

            DeviceInterface.DeviceMessage(globaldevicedata.hdev,
                REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);

            globaldevicedata.firparameter[chan] = firparameter;

            bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, chan, 
                globaldevicedata.firbypass[chan] == 0 ? false : true);
        
            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, chan);
            bodeplot.UpdatePolyLine0(chan);

        }

        /// <summary>
        /// The channel comes from a MenuItem Tag, or from the FirControl Tag when the FirControl
        /// paste event forwards here. The clipboard stream is read as the raw marshalled bytes that
        /// copyfir_Click produced.
        /// </summary>
        private void pastefir_Click(Object sender, RoutedEventArgs e)
        {
            int chan;
            MenuItem mnu = sender as MenuItem;

            if (mnu != null)
            {
                chan = Int32.Parse(mnu.Tag.ToString());
            }
            else
            {
                FirControl fircontrol = sender as FirControl;
                chan = Int32.Parse(fircontrol.Tag.ToString());
            }

            // The direct cast expects the "FIR" data to be a MemoryStream; if there is no such
            // entry, GetData gives null and the method returns.
            System.IO.MemoryStream memo = (System.IO.MemoryStream)System.Windows.Clipboard.GetData("FIR");
            if (memo == null)
            {
                return;
            }

            FIRPARAMETER firparameter = new FIRPARAMETER();
            
            int size = System.Runtime.InteropServices.Marshal.SizeOf(firparameter);
            byte[] data = new byte[size];
            // Read fills at most `size` bytes; if the stream holds fewer, the rest of `data` stays
            // zero and is marshalled as zero fields.
            memo.Read(data, 0, size);

            IntPtr buffer = Marshal.AllocHGlobal(size);
            Marshal.Copy(data, 0, buffer, size);

            firparameter = (FIRPARAMETER)Marshal.PtrToStructure(buffer, typeof(FIRPARAMETER));
            Marshal.FreeHGlobal(buffer);

            PasteFir(ref firparameter, chan);
        }

        /// <summary>
        /// Marshals the channel's stored FIRPARAMETER into a byte array of Marshal.SizeOf length,
        /// wraps it in a MemoryStream and places it on the clipboard as "FIR". Because
        /// pastefir_Click reads the same length with the same struct, a copy followed by a paste
        /// reproduces every field.
        /// </summary>
        private void copyfir_Click(Object sender, RoutedEventArgs e)
        {
            int chan;
            MenuItem mnu = sender as MenuItem;
            if (mnu != null)
            {
                chan = Int32.Parse(mnu.Tag.ToString());
            }
            else
            {
                FirControl fircontrol = sender as FirControl;
                chan = Int32.Parse(fircontrol.Tag.ToString());
            }

            FIRPARAMETER firparameter = new FIRPARAMETER();

            int size = Marshal.SizeOf(firparameter);
            firparameter = globaldevicedata.firparameter[chan];
            byte[] data = new byte[size];

            System.IO.MemoryStream memo = new System.IO.MemoryStream(size);

            IntPtr buffer = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(firparameter, buffer, true);
            Marshal.Copy(buffer, data, 0, size);
            memo.Write(data, 0, size);
            

            System.Windows.Clipboard.SetData("FIR", memo);
            Marshal.FreeHGlobal(buffer);
        }

        /// <summary>
        /// Does nothing until `bodeplot` is assigned. On show it refreshes all six panels from
        /// device data and recalculates the FIR curve only for channels whose header changed since
        /// the last show. It then switches the plot to FIR format with the current channel active
        /// and sets every toggle button from the plot's flags, so the buttons match the plot and
        /// not their own earlier state. On hide it only hides the plot.
        /// </summary>
        private void Window_IsVisibleChanged(Object sender, DependencyPropertyChangedEventArgs e)
        {
            if (bodeplot == null)
            {
                return;
            }

            if ((Boolean)e.NewValue == true)
            {
                bodeplot.Visibility = System.Windows.Visibility.Visible;

                for (int i = 0; i < 6; i++)
                {
                    fircontrols[i].SetParameter(ref globaldevicedata.firparameter[i].firheader);
                    fircontrols[i].SetMute(Convert.ToBoolean(globaldevicedata.mute[i]));
                    fircontrols[i].SetBypass(Convert.ToBoolean(globaldevicedata.firbypass[i]));
                    fircontrols[i].SetTrim(globaldevicedata.xoverarray[i].xoverex.trim);

                    // The cache is updated before CalculateFirFilter runs, so an unchanged header
                    // skips the recalculation on every later show.
                    if (!firheader[i].Equals(globaldevicedata.firparameter[i].firheader))
                    {
                        firheader[i] = globaldevicedata.firparameter[i].firheader;
                        bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, i,
                            Convert.ToBoolean(globaldevicedata.firbypass[i]));
                    }
                }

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
            {
                bodeplot.Visibility = System.Windows.Visibility.Hidden;
            }
        }

        /// <summary>
        /// Resets one channel's FIR through the native ClearFir, which takes the header by ref and
        /// fills four point arrays of plot-width length. The linear magnitude array starts at 1
        /// before the call. On a nonzero result the arrays become the channel's pixel buffers, the
        /// panel shows the header, and the curve is rebuilt. Any exception shows a message box.
        /// </summary>
        private void fircontrol_ClearFir(Object sender, RoutedEventArgs e)
        {
            FirControl fircontrol = sender as FirControl;
            int chan = Int32.Parse(fircontrol.Tag.ToString());

            int i = chan;

            int count = (int)bodeplot.bodeplot.Width;

            PIXELS[] pixel = bodeplot.GetPixels();
            double[] pl = new double[count];
            double[] pp = new double[count];
            double[] ql = new double[count];
            double[] qq = new double[count];
            for (int m = 0; m < count; m++)
            {
                ql[m] = 1;
            }

            try
            {
                if (ClearFir(globaldevicedata.hdev, i,ref 
                    globaldevicedata.firparameter[i].firheader, 
                    count, pl, pp, ql, qq) != 0)
                {
                    for (int m = 0; m < count; m++)
                    {
                        pixel[i].logM[m] = pl[m];
                        pixel[i].degPh[m] = pp[m];
                        pixel[i].linM[m] = ql[m];
                        pixel[i].radPh[m] = qq[m];
                    }

                    //flush to screen
                    fircontrols[i].SetParameter(ref globaldevicedata.firparameter[i].firheader);
                    
                    bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, i,
                        globaldevicedata.firbypass[i] == 0 ? false : true);
                    bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, i);
                    bodeplot.UpdatePolyLine0(i);
                }
            }
            catch (Exception)
            {
                MessageBox.Show("Can not clear Fir!", "Error");
            }

            pl = null;
            pp = null;
            ql = null;
            qq = null;
        }

        /// <summary>
        /// Native entry points in DeviceLibrary: `h` is the device handle `hdev`, and each double
        /// array must hold at least `points` elements because the library fills them.
        /// </summary>
        [DllImport("DeviceLibrary")]
        private static extern int GetFirPoints(Int64 h, int chan, ref FIRHEADER firheader,int points, double[] l, double[] ph, double[] ll, double[] r);
        
        [DllImport("DeviceLibrary")]
        private static extern int ExportFir(Int64 h,int chan);

        [DllImport("DeviceLibrary")]
        private static extern int ClearFir(Int64 h, int chan, ref FIRHEADER firheader, int points, double[] log, double[] ph, double[] lin, double[] r);

        [DllImport("DeviceLibrary")]
        private static extern int LoadFirFile(Int64 h, int chan, ref FIRHEADER firheader, int points, double[] log, double[] ph, double[] lin, double[] r);

        [DllImport("DeviceLibrary")]
        private static extern int CopyPasteFir(Int64 h, int chan, ref FIRHEADER firheader, int copy, int points, double[] log, double[] ph, double[] lin, double[] r);
        
        /// <summary>
        /// Loads a FIR file for one channel through LoadFirFile. The array roles are swapped
        /// compared with ClearFir: `ql` goes in the log-magnitude slot and `pl`, prefilled with 1,
        /// in the linear slot. The copy-back keeps that swap, with ql to logM and pl to linM, so
        /// each buffer receives the array passed in its slot.
        /// </summary>
        private void fircontrol_LoadFir(Object sender, RoutedEventArgs e)
        {
            FirControl fircontrol = sender as FirControl;
            int chan = Int32.Parse(fircontrol.Tag.ToString());

            int i = chan;

            int count = (int)bodeplot.bodeplot.Width;

            PIXELS[] pixel = bodeplot.GetPixels();
            double[] pl = new double[count];
            double[] pp = new double[count];
            double[] ql = new double[count];
            double[] qq = new double[count];
            for (int m = 0; m < count; m++)
            {
                pl[m] = 1;
            }

            try
            {
                if (LoadFirFile(globaldevicedata.hdev, i,
                    ref globaldevicedata.firparameter[i].firheader,
                    count, ql, pp, pl, qq) != 0)
                {
                    for (int m = 0; m < count; m++)
                    {
                        pixel[i].logM[m] = ql[m];
                        pixel[i].degPh[m] = pp[m];
                        pixel[i].linM[m] = pl[m];
                        pixel[i].radPh[m] = qq[m];
                    }

                    //flush to screen
                    fircontrols[chan].SetParameter(ref globaldevicedata.firparameter[i].firheader);

                    bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, i,
                        globaldevicedata.firbypass[i] == 0 ? false : true);
                    bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, i);
                    bodeplot.UpdatePolyLine0(i);
                }
            }
            catch (Exception)
            {
                MessageBox.Show("Can not load Firfile!", "Error");
            }

            ql = null;
            pp = null;
            pl = null;
            qq = null;
        }

        /// <summary>
        /// The return value of ExportFir is not checked; only an exception, such as a missing
        /// DeviceLibrary, shows the error box.
        /// </summary>
        private void fircontrol_ExportFir(Object sender, RoutedEventArgs e)
        {
            FirControl fircontrol = sender as FirControl;
            int chan = Int32.Parse(fircontrol.Tag.ToString());

            int i = chan;

            try
            {
                ExportFir(globaldevicedata.hdev, i);
            }
            catch
            {
                MessageBox.Show("Can not export to Firfile!", "Error");
            }
        }

        /// <summary>
        /// Stores the bypass flag as 0 or 1, writes it without checking the result, and rebuilds
        /// the curve with the new flag.
        /// </summary>
        private void fircontrol_BypassFir(Object sender, RoutedEventArgs e)
        {
            FirParameterEventArgs data = e as FirParameterEventArgs;
            FirControl fircontrol = sender as FirControl;
            int chan = Int32.Parse(fircontrol.Tag.ToString());

            int i = chan;
            globaldevicedata.firbypass[i] = Convert.ToInt32(data.bypass);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev,REQUESTTYPE.WRITE,
                    PARAMETER.FIRBYPASS, i, 0, ref globaldevicedata.firbypass[i]);
            bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, i, 
                globaldevicedata.firbypass[i] == 0 ? false : true);
            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, i);
            bodeplot.UpdatePolyLine0(i);
        }

        /// <summary>
        /// Trim is kept in the channel's crossover record, so after the write the crossover curve
        /// is recalculated before the FIR curve. CalculateFirFilter is skipped because the
        /// coefficients do not change. A result of 1 refreshes the panel with the value as
        /// returned.
        /// </summary>
        private void fircontrol_TrimChanged(Object sender, RoutedEventArgs e)
        {
            FirParameterEventArgs data = e as FirParameterEventArgs;
            FirControl fircontrol = sender as FirControl;
            int chan = Int32.Parse(fircontrol.Tag.ToString());

            int i = chan;
            globaldevicedata.xoverarray[i].xoverex.trim = data.trim;

            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE,
                PARAMETER.TRIM, i, 0, ref globaldevicedata.xoverarray[i].xoverex.trim) == 1)
            {
                fircontrols[i].SetTrim(globaldevicedata.xoverarray[i].xoverex.trim);
            }

            bodeplot.CalculateFilter0(DATATYPE.MXOVER, i);            
            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, i);
            bodeplot.UpdatePolyLine0(i);
       }

        /// <summary>
        /// Stores mute as 0 or 1 and writes it; a result of 1 makes the panel show the stored
        /// value. Only the combined curve is rebuilt, because the FIR coefficients stay the same.
        /// </summary>
        private void fircontrol_MuteChanged(Object sender, RoutedEventArgs e)
        {
            FirParameterEventArgs data = e as FirParameterEventArgs;
            FirControl fircontrol = sender as FirControl;
            int chan = Int32.Parse(fircontrol.Tag.ToString());

            int i = chan;
            globaldevicedata.mute[i] = Convert.ToInt32(data.mute);

            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE,
                PARAMETER.MUTE, i, 0, ref globaldevicedata.mute[i]) == 1)
            {
                fircontrols[i].SetMute(Convert.ToBoolean(globaldevicedata.mute[i]));
            }

            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, i);
            
            bodeplot.UpdatePolyLine0(i);
        }

        /// <summary>
        /// The FirControl copy and paste events forward here with the FirControl as sender, so the
        /// shared click handlers take the FirControl branch to read the channel.
        /// </summary>
        private void fircontrol1_CopyFir(Object sender, RoutedEventArgs e)
        {
            copyfir_Click(sender,e);
        }

        private void fircontrol1_PasteFir(Object sender, RoutedEventArgs e)
        {
            pastefir_Click(sender, e);
        }
    }
}
