/*
 * Runs a single-channel FIR filter panel that keeps a shared DEVICE data block, the device and a
 * Bode plot in step. Handlers for FirControl events write a changed value into globaldevicedata
 * and send it to the device through DeviceInterface.DeviceMessage. They then refresh the control,
 * sometimes from a value the device may have adjusted, and redraw that channel's curve with
 * CalculateFirFilter, CalculateFilter0 and UpdatePolyLine0 in that order. OnTimer and the
 * visibility handler move values the other way, from globaldevicedata into the control. Native
 * DeviceLibrary calls fill per-pixel magnitude and phase arrays when a filter is cleared or
 * loaded, and copy and paste move a whole FIRPARAMETER through the clipboard as raw marshalled
 * bytes.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using DSP;


namespace DSPControllerUI
{
    public partial class FirWindow : UserControl
    {
        #region DLLImports

        /// <summary>
        /// These native functions take the device handle as a 64-bit long plus a channel. The array
        /// variants fill points-long double arrays, which the callers below copy into logM, degPh,
        /// linM and radPh, and a nonzero return is treated as success.
        /// </summary>
        [DllImport("DeviceLibrary")]
        static extern int GetFirPoints(long h, int chan, ref DSP.FIRHEADER firheader, int points, double[] l, double[] ph, double[] ll, double[] r);

        [DllImport("DeviceLibrary")]
        static extern int ExportFir(long h, int chan);

        [DllImport("DeviceLibrary")]
        static extern int ClearFir(long h, int chan, ref DSP.FIRHEADER firheader, int points, double[] log, double[] ph, double[] lin, double[] r);

        [DllImport("DeviceLibrary")]
        static extern int LoadFirFile(long h, int chan, ref DSP.FIRHEADER firheader, int points, double[] log, double[] ph, double[] lin, double[] r);

        [DllImport("DeviceLibrary")]
        static extern int CopyPasteFir(long h, int chan, ref DSP.FIRHEADER firheader, int copy, int points, double[] log, double[] ph, double[] lin, double[] r);
        #endregion

        #region Routed Commands
        /// <summary>
        /// Copy and paste commands; their CanExecute and Executed handlers are in the Routed
        /// Command implementation region below.
        /// </summary>
        public static RoutedCommand CopyFirFilterCommand = new RoutedCommand("CopyFirFilterCommand", typeof(FirWindow));
        public static RoutedCommand PasteFirFilterCommand = new RoutedCommand("PasteFirFilterCommand", typeof(FirWindow));
        #endregion

        /// <summary>
        /// Shared device state, assigned from outside. Handlers index its arrays by channel and
        /// pass its hdev handle to device calls; apart from the visibility handler, nothing here
        /// checks it or bodeplot for null.
        /// </summary>
        public DEVICE globaldevicedata;

        /// <summary>
        /// Last FIR header drawn for each channel. The visibility handler compares against it so
        /// the FIR curve is recomputed only when the stored header has changed.
        /// </summary>
        private DSP.FIRHEADER[] firheader = new DSP.FIRHEADER[1]; 
        /// <summary>
        /// Last lParam seen by OnTimer. It starts at 0, so a first tick with lParam 0 is skipped as
        /// unchanged.
        /// </summary>
        private int fingerprint;
        
        public Bodeplot bodeplot;
        private int channel;

        /// <summary>
        /// One FirControl per channel, indexed by the channel number parsed from control Tags; only
        /// index 0 is filled.
        /// </summary>
        private FirControl[] fircontrols = new FirControl[1];


        public FirWindow()
        {
            InitializeComponent();
            fircontrols[0] = fircontrol1;
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            fircontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle");
        }

        /// <summary>
        /// Copies Marshal.SizeOf(anyType) bytes, starting at position, into unmanaged memory and
        /// marshals them into a new boxed instance of anyType. It returns null when too few bytes
        /// remain: a 16-byte struct at position 10 of a 20-byte array needs 16 bytes, but only 10
        /// are left.
        /// </summary>
        public static object RawDeserialize(byte[] rawData, int position, Type anyType)
        {
            int rawsize = Marshal.SizeOf(anyType);
            if (rawsize > rawData.Length - position)
                return null;
         
            IntPtr buffer = Marshal.AllocHGlobal(rawsize);
            Marshal.Copy(rawData, position, buffer, rawsize);
            object retobj = Marshal.PtrToStructure(buffer, anyType);
            Marshal.FreeHGlobal(buffer);
            return retobj;
        }


        /// <summary>
        /// Each toggle handler copies its button's checked state into the matching Bode plot flag.
        /// IsChecked.Value throws if a button is left in the indeterminate state.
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
        /// Refreshes the controls when lParam, used as a change stamp, differs from the last value
        /// seen; wParam is not read. Mute, trim, FIR header and bypass are copied from
        /// globaldevicedata into each control, and the method returns 0 in both cases.
        /// </summary>
        public int OnTimer(int wParam, int lParam)
        {
            if (fingerprint == lParam)
                return 0;
            fingerprint = lParam;


            // The loop bound of 1 matches the single entry in fircontrols.
            for (int i = 0; i < 1; i++)
            {
                fircontrols[i].SetMute(Convert.ToBoolean(globaldevicedata.mute[i]));
                fircontrols[i].SetTrim(globaldevicedata.xoverarray[i].xoverex.trim);
                fircontrols[i].SetParameter(ref globaldevicedata.firparameter[i].firheader);
                fircontrols[i].SetBypass(Convert.ToBoolean(globaldevicedata.firbypass[i]));
            }

            return 0;
        }

        /// <summary>
        /// Handles callbacks from the Bode plot. HIGHLIGHT fills the current channel's info label
        /// with that channel's plot colour, or clears it to transparent. FREQGAIN shows and sends
        /// the header now held in globaldevicedata, then redraws. Other notification kinds fall
        /// through, and the method always returns 0.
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
                    return 0;

                case Bodeplot.NOFIFYINFO.FREQGAIN:
                    fircontrols[Channel].SetParameter(ref globaldevicedata.firparameter[Channel].firheader);
                    // The header is passed by ref so the device call can write back an adjusted
                    // value; a return of exactly 1 triggers a second SetParameter to show it.
                    if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.FIRHEADER, Channel, 0, ref globaldevicedata.firparameter[Channel].firheader) == 1)
                    {
                        fircontrols[Channel].SetParameter(ref globaldevicedata.firparameter[Channel].firheader);
                    }
                    // The redraw order is: rebuild the FIR response, passing bypass as a bool
                    // where 0 means active; then run CalculateFilter0 for FIR data; then rebuild
                    // the polyline from those results.
                    bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, Channel, (globaldevicedata.firbypass[Channel] == 0) ? false : true);
                    bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, Channel);
                    bodeplot.UpdatePolyLine0(Channel);
                    break;
            }
            return 0;
        }


        /// <summary>
        /// The channel comes from the sender's Tag, which must hold an integer string or int.Parse
        /// throws. The new header is stored in globaldevicedata first, so the ref write sends that
        /// copy, and any nonzero return refreshes the control from it.
        /// </summary>
        private void fircontrol_Parameter(object sender, RoutedEventArgs e)
        {
            FirParameterEventArgs fe = (FirParameterEventArgs)e;
            FirControl fc = (FirControl)sender;
            int fn = int.Parse(fc.Tag.ToString());

            globaldevicedata.firparameter[fn].firheader = fe.firheader;
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.FIRHEADER, fn, 0, ref globaldevicedata.firparameter[fn].firheader) != 0)
            {
                fircontrols[fn].SetParameter(ref globaldevicedata.firparameter[fn].firheader);
            }
            bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, fn, (globaldevicedata.firbypass[fn] == 0) ? false : true);
            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, fn);
            bodeplot.UpdatePolyLine0(fn);
        }

        private void db_Click(object sender, RoutedEventArgs e)
        {
            // Show50db is true whenever the 25 dB radio button is not checked.
            bodeplot.Show50db = !rb25db.IsChecked.Value;
        }

        private void magnitudebtn_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowMagnitude = magnitudebtn.IsChecked.Value;
        }

        private void channel_Click(object sender, RoutedEventArgs e)
        {
            // The radio button's Tag holds the channel number. Assigning the property rather than
            // the field also makes that channel active in the plot.
            int chan = int.Parse(((RadioButton)sender).Tag.ToString());
            Channel = chan;
        }

        public void BringFirBankToForeground(int c)
        {
            bodeplot.ActiveChannel = c;
        }

        /// <summary>
        /// Setting Channel also calls BringFirBankToForeground, which sets bodeplot.ActiveChannel;
        /// writing the field directly would skip that step.
        /// </summary>
        public int Channel
        {
            get { return channel; }
            set
            {
                channel = value;
                BringFirBankToForeground(value);
            }
        }
        #region Routed Command implementation

        /// <summary>
        /// Copy is always allowed. The executed handler does nothing, because copying is done by
        /// copyfir_Click.
        /// </summary>
        public void CopyFirFilterCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyFirFilterCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        { }

        /// <summary>
        /// Paste is enabled only while the clipboard holds data under the "FIR" format name that
        /// copyfir_Click writes.
        /// </summary>
        public void PasteFirFilterCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = Clipboard.ContainsData("FIR");
        }

        /// <summary>
        /// This only marks the command as handled; the paste itself is done in pastefir_Click.
        /// </summary>
        public void PasteFirFilterCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// Returns false at once when there is no device handle (hdev 0). Otherwise it sizes the
        /// buffers to the plot width in pixels: a width of 600.7 truncates to 600 points. It
        /// queries the library for the current Channel and copies each point into p[chan],
        /// returning true on a nonzero result.
        /// </summary>
        private bool GetFirPoints(int chan)
        {
            if (globaldevicedata.hdev == 0)
                return false;

            int points = (int)bodeplot.bodeplot.Width;
            DSP.PIXELS[] p = bodeplot.GetPixels();

            double[] dlog = new double[points];
            double[] dpphase = new double[points];
            double[] dlin = new double[points];
            double[] drphase = new double[points];

            try
            {

                if (GetFirPoints(globaldevicedata.hdev, Channel, ref globaldevicedata.firparameter[Channel].firheader, points, dlog, dpphase, dlin, drphase) != 0)
                {
                    for (int i = 0; i < points; i++)
                    {
                        p[chan].logM[i] = dlog[i];
                        p[chan].degPh[i] = dpphase[i];
                        p[chan].linM[i] = dlin[i];
                        p[chan].radPh[i] = drphase[i];
                    }
                    return true;
                }
            }
            catch (System.DllNotFoundException)
            {
            }
            catch (System.Exception)
            {
                // A missing DeviceLibrary is caught by the clause above and ends in a silent
                // false. Any other exception shows this message and then also returns false.
                MessageBox.Show("Can not paste Fir!", "Error");
            }
            dlog = null;
            dpphase = null;
            dlin = null;
            drphase = null;
            return false;
        }

        /// <summary>
        /// Writes a whole FIRPARAMETER to the device as a function request. The request block mr is
        /// filled with WRITE, TYPE_FIR and this channel's firID, the parameter is marshalled into
        /// the buffer at mr.lParam, and mr is sent. Only after that is the local copy replaced and
        /// the channel redrawn; the device call's result is not examined.
        /// </summary>
        public void PasteFir(ref DSP.FIRPARAMETER firparameter, int chan)
        {
            globaldevicedata.mr.request = REQUESTTYPE.WRITE;
            globaldevicedata.mr.type = MDATATYPE.TYPE_FIR;
            globaldevicedata.mr.idc = globaldevicedata.firID[chan];

            int size = System.Runtime.InteropServices.Marshal.SizeOf(firparameter);
            // mr.lParam must already point to unmanaged memory at least size bytes long. With
            // fDeleteOld true, any references held by the structure already in that memory are
            // freed first.
            System.Runtime.InteropServices.Marshal.StructureToPtr(firparameter, globaldevicedata.mr.lParam, true);

            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);

            globaldevicedata.firparameter[chan] = firparameter;

            bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, chan, (globaldevicedata.firbypass[chan] == 0) ? false : true);
            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, chan);
            bodeplot.UpdatePolyLine0(chan);
        }

        /// <summary>
        /// The sender can be a menu item or a FirControl, and both carry the channel in Tag. The
        /// method returns quietly when the clipboard has no "FIR" data or the data is not a
        /// MemoryStream.
        /// </summary>
        private void pastefir_Click(object sender, RoutedEventArgs e)
        {
            int chan;
            MenuItem mi = sender as MenuItem;
            if (mi != null)
            {
                chan = int.Parse(mi.Tag.ToString());
            }
            else
            {
                FirControl fc = sender as FirControl;
                chan = int.Parse(fc.Tag.ToString());
            }

            System.IO.MemoryStream m = Clipboard.GetData("FIR") as System.IO.MemoryStream;
            if (m == null)
                return;

            DSP.FIRPARAMETER firparameter = new DSP.FIRPARAMETER();
            int size = Marshal.SizeOf(firparameter);
            byte[] buffer = new byte[size];

            // Read may return fewer than size bytes; in that case the rest of buffer stays zero
            // and those fields unmarshal as zero.
            m.Read(buffer, 0, size);

            IntPtr pBuffer = Marshal.AllocHGlobal(size);

            Marshal.Copy(buffer, 0, pBuffer, size);

            // Turns the raw bytes back into a FIRPARAMETER, the reverse of the layout
            // copyfir_Click writes.
            firparameter = (FIRPARAMETER)Marshal.PtrToStructure(pBuffer, typeof(FIRPARAMETER));

            Marshal.FreeHGlobal(pBuffer);
            PasteFir(ref firparameter, chan);
        }



        /// <summary>
        /// Gets the channel from the sender's Tag the same way pastefir_Click does. It then puts
        /// that channel's stored FIRPARAMETER on the clipboard as exactly Marshal.SizeOf bytes of
        /// its unmanaged layout, inside a MemoryStream.
        /// </summary>
        private void copyfir_Click(object sender, RoutedEventArgs e)
        {
            int chan;
            MenuItem mi = sender as MenuItem;
            if (mi != null)
            {
                chan = int.Parse(mi.Tag.ToString());
            }
            else
            {
                FirControl fc = sender as FirControl;
                chan = int.Parse(fc.Tag.ToString());
            }


            DSP.FIRPARAMETER firparameter = new DSP.FIRPARAMETER();

            int size = Marshal.SizeOf(firparameter);

            firparameter = globaldevicedata.firparameter[chan];
            byte[] buffer = new byte[size];

            System.IO.MemoryStream m = new System.IO.MemoryStream(size);

            IntPtr pBuffer = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(firparameter, pBuffer, true);

            Marshal.Copy(pBuffer, buffer, 0, size);
            m.Write(buffer, 0, size);

            // The data is stored under the custom "FIR" format name that pastefir_Click and the
            // paste command's CanExecute look for.
            Clipboard.SetData("FIR", m);

            Marshal.FreeHGlobal(pBuffer);
        }

        /// <summary>
        /// Returns early until bodeplot has been assigned. On show, it pushes stored device values
        /// into the controls and recomputes the FIR curve only for channels whose header differs
        /// from the last one drawn. It then switches the plot to FIR format on the current channel
        /// and sets every toolbar toggle from the plot's own flags, so the buttons match the plot.
        /// On hide, it only hides the plot.
        /// </summary>
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (bodeplot == null)
                return;

            if ((bool)e.NewValue)
            {
                bodeplot.Visibility = Visibility.Visible;
                for (int i = 0; i < 1; i++)
                {
                    fircontrols[i].SetParameter(ref globaldevicedata.firparameter[i].firheader);
                    fircontrols[i].SetMute(Convert.ToBoolean(globaldevicedata.mute[i]));
                    fircontrols[i].SetBypass(Convert.ToBoolean(globaldevicedata.firbypass[i]));
                    fircontrols[i].SetTrim(globaldevicedata.xoverarray[i].xoverex.trim);
                    // This is a value comparison against the last header drawn; when they match,
                    // the existing curve is kept and the recalculation is skipped.
                    if (!firheader[i].Equals(globaldevicedata.firparameter[i].firheader))
                    {
                        firheader[i] = globaldevicedata.firparameter[i].firheader;
                        bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, i, Convert.ToBoolean(globaldevicedata.firbypass[i]));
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
                bodeplot.Visibility = Visibility.Hidden;
            }
        }

        /// <summary>
        /// Asks the library to clear this channel's FIR, passing the header by ref so it receives
        /// the cleared header. On a nonzero return it copies the per-pixel response into the plot
        /// buffer, shows the new header and redraws. Any exception, including a missing library,
        /// shows the error message.
        /// </summary>
        private void fircontrol_ClearFir(object sender, RoutedEventArgs e)
        {
            FirControl fc = sender as FirControl;
            int tag = int.Parse(fc.Tag.ToString());
            int chan = tag;

            int points = (int)bodeplot.bodeplot.Width;
            DSP.PIXELS[] p = bodeplot.GetPixels();


            double[] dlog = new double[points];
            double[] dpphase = new double[points];
            double[] dlin = new double[points];
            double[] drphase = new double[points];

            // Each linear-magnitude point starts at 1, which is unity gain, before the library may
            // overwrite it.
            for (int i = 0; i < points; i++)
                dlin[i] = 1;
            try
            {
                if (ClearFir(globaldevicedata.hdev, chan, ref globaldevicedata.firparameter[chan].firheader, points, dlog, dpphase, dlin, drphase) != 0)
                {
                    for (int i = 0; i < points; i++)
                    {
                        p[chan].logM[i] = dlog[i];
                        p[chan].degPh[i] = dpphase[i];
                        p[chan].linM[i] = dlin[i];
                        p[chan].radPh[i] = drphase[i];
                    }
                    fircontrols[chan].SetParameter(ref globaldevicedata.firparameter[chan].firheader);
                    bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, chan, (globaldevicedata.firbypass[chan] == 0) ? false : true);
                    bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, chan);
                    bodeplot.UpdatePolyLine0(chan);
                }
            }
            catch (System.Exception)
            {
                MessageBox.Show("Can not clear Fir!", "Error");
            }
            dlog = null;
            dpphase = null;
            dlin = null;
            drphase = null;
        }

        /// <summary>
        /// Loads a FIR file for the sender's channel through the library. On a nonzero return it
        /// fills the plot buffer, shows the header and redraws, and any exception shows the load
        /// error.
        /// </summary>
        private void fircontrol_LoadFir(object sender, RoutedEventArgs e)
        {
            FirControl fc = sender as FirControl;
            int tag = int.Parse(fc.Tag.ToString());
            int chan = tag;

            int points = (int)bodeplot.bodeplot.Width;
            DSP.PIXELS[] p = bodeplot.GetPixels();

            
            double[] dlog = new double[points];
            double[] dpphase = new double[points];
            double[] dlin = new double[points];
            double[] drphase = new double[points];

            for (int i = 0; i < points; i++)
                dlog[i] = 1;
            try
            {
                // dlin is passed in the log-magnitude position and dlog in the linear position,
                // and the copy loop swaps them back. So logM receives the library's log output and
                // linM its linear output, and dlog's starting value of 1 seeds the linear array.
                if (LoadFirFile(globaldevicedata.hdev, chan, ref globaldevicedata.firparameter[chan].firheader, points, dlin, dpphase, dlog, drphase) != 0)
                {
                    for (int i = 0; i < points; i++)
                    {
                        p[chan].logM[i] = dlin[i];
                        p[chan].degPh[i] = dpphase[i];
                        p[chan].linM[i] = dlog[i];
                        p[chan].radPh[i] = drphase[i];
                    }
                    fircontrols[tag].SetParameter(ref globaldevicedata.firparameter[chan].firheader);
                    bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, chan, (globaldevicedata.firbypass[chan] == 0) ? false : true);
                    bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, chan);
                    bodeplot.UpdatePolyLine0(chan);
                }
            }
            catch (System.Exception)
            {
                MessageBox.Show("Can not load Firfile!", "Error");
            }
            dlin = null;
            dpphase = null;
            dlog = null;
            drphase = null;
        }

        /// <summary>
        /// The export result is ignored; only an exception, including a missing library, produces
        /// the message.
        /// </summary>
        private void fircontrol_ExportFir(object sender, RoutedEventArgs e)
        {
            FirControl fc = sender as FirControl;
            int tag = int.Parse(fc.Tag.ToString());
            int chan = tag;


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
        /// Stores the bypass flag as 0 or 1, writes it to the device, and redraws with the new
        /// state. The device result is not examined, so the control is not refreshed from it.
        /// </summary>
        private void fircontrol_BypassFir(object sender, RoutedEventArgs e)
        {
            FirParameterEventArgs fe = (FirParameterEventArgs)e;
            FirControl fc = sender as FirControl;
            int tag = int.Parse(fc.Tag.ToString());
            int chan = tag;

            globaldevicedata.firbypass[chan] = Convert.ToInt32(fe.bypass);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.FIRBYPASS, chan, 0, ref globaldevicedata.firbypass[chan]);

            bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, chan, (globaldevicedata.firbypass[chan] == 0) ? false : true); ;
            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, chan);
            bodeplot.UpdatePolyLine0(chan);
        }
        /// <summary>
        /// Trim is kept in the channel's crossover block. For that reason both the MXOVER and FIR
        /// stages go through CalculateFilter0 before the polyline is rebuilt, while the FIR
        /// response itself is not recomputed.
        /// </summary>
        private void fircontrol_TrimChanged(object sender, RoutedEventArgs e)
        {
            FirParameterEventArgs fe = (FirParameterEventArgs)e;
            FirControl fc = sender as FirControl;
            int tag = int.Parse(fc.Tag.ToString());
            int chan = tag;

            globaldevicedata.xoverarray[chan].xoverex.trim = fe.trim;
            // A return of exactly 1 shows the trim value the device may have written back through
            // the ref argument.
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.TRIM, chan, 0, ref globaldevicedata.xoverarray[chan].xoverex.trim) == 1)
            {
                fircontrols[tag].SetTrim(globaldevicedata.xoverarray[chan].xoverex.trim);
            }
            bodeplot.CalculateFilter0(DATATYPE.MXOVER, chan);
            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, chan);
            bodeplot.UpdatePolyLine0(chan);
        }

        /// <summary>
        /// Stores mute as 0 or 1 and shows the device's value on a return of 1. Only the FIR
        /// CalculateFilter0 stage and the polyline are redone; CalculateFirFilter is not called
        /// here.
        /// </summary>
        private void fircontrol_MuteChanged(object sender, RoutedEventArgs e)
        {
            FirParameterEventArgs fe = (FirParameterEventArgs)e;
            FirControl fc = sender as FirControl;
            int tag = int.Parse(fc.Tag.ToString());
            int chan = tag;


            globaldevicedata.mute[chan] = Convert.ToInt32(fe.mute);

            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.MUTE, chan, 0, ref globaldevicedata.mute[chan]) == 1)
            {
                fircontrols[tag].SetMute(Convert.ToBoolean(globaldevicedata.mute[chan]));
            }

            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, chan);
            bodeplot.UpdatePolyLine0(chan);
        }

        /// <summary>
        /// Forwards the FirControl's own copy and paste events to the menu handlers, which read the
        /// channel from the control's Tag.
        /// </summary>
        private void fircontrol1_CopyFir(object sender, RoutedEventArgs e)
        {
            copyfir_Click(sender, e);
        }

        private void fircontrol1_PasteFir(object sender, RoutedEventArgs e)
        {
            pastefir_Click(sender, e);
        }
        #endregion

    }
}
