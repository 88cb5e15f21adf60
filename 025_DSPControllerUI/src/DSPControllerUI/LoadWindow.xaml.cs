/*
 * Shows and drives load measurement for two output channels. For each channel it draws the
 * measured sweep curve, a stored reference curve and a tolerance band around that reference, and
 * it shows live voltage, current and impedance readings. All state lives in the shared
 * globaldevicedata object, which UserControl_Loaded reads without a null guard for most fields, so
 * it must be assigned before the control loads. The periodic Set* methods read from that object to
 * refresh the display. The button and control handlers write to it and, when a device handle is
 * open, pass each change to the native library through fnPtrCommand. Sweep data use 150 log-spaced
 * points from 20 Hz to 20 kHz, which the axis helpers convert to plot coordinates.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Shapes;
using Figaro;
using QuasaRel;
using System.Runtime.InteropServices; 


namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for LoadWindow.xaml
    /// </summary>
    public partial class LoadWindow : UserControl
    {
        /// <summary>
        /// Overloads of one native entry point that differ only in the payload: a sweep struct by
        /// reference, a raw pointer, an int value, or the device settings struct by reference. h is
        /// the device handle, cmd selects the operation and c is the channel.
        /// </summary>
        [DllImport("RCM28RemoteAmpsUI")]
        static extern bool fnPtrCommand(long h, CMD cmd, int c, int idx, ref SWEEPPARAMETER sweep);
        [DllImport("RCM28RemoteAmpsUI")]
        static extern bool fnPtrCommand(long h, CMD cmd, int c, int idx, IntPtr ptr);
        [DllImport("RCM28RemoteAmpsUI")]
        static extern bool fnPtrCommand(long h, CMD cmd, int c, int idx, int v);
        [DllImport("RCM28RemoteAmpsUI")]
        static extern bool fnPtrCommand(long h, CMD cmd, int c, int idx, ref DEVICESETTING pds);


        /// <summary>
        /// Shared device state read and written by most methods here. An hdev of zero means no
        /// device is open; every command call below is then skipped and changes stay local.
        /// </summary>
        public DEVICE globaldevicedata = null;
        
        /// <summary>
        /// Per-channel plot lines, where index 0 and 1 match the channel numbers held in the button
        /// Tags: the measured curve, the reference curve and the closed tolerance outline.
        /// </summary>
        private Polyline[] polyline = new Polyline[2] { null, null };
        private Polyline[] refpolyline = new Polyline[2] { null, null };
        private Polyline[] tolpolyline = new Polyline[2] { null, null };
        
        /// <summary>
        /// Per-channel buttons, filled in UserControl_Loaded rather than the constructor. Their
        /// enabled state follows whether a measurement or a reference exists for that channel.
        /// </summary>
        private ToggleButton[] showloadplotbtn = new ToggleButton[2]{ null, null };
        private ToggleButton[] showreferencebtn = new ToggleButton[2] { null, null };
        private Button[] clearbtn = new Button[2] { null, null };
        private Button[] importbtn = new Button[2] { null, null };
        private Button[] exportbtn = new Button[2] { null, null };
        private Button[] setrefbtn = new Button[2] { null, null };
        private Button[] clearrefbtn = new Button[2] { null, null };

        /// <summary>
        /// Per-channel reference curve and upper and lower tolerance limits, held in ohms once
        /// built. There is one entry per sweep point from istart to istop, indexed relative to
        /// istart, and UpdateRefPlotIfSweepActive rebuilds them.
        /// </summary>
        private float[][] refloadvalue = new float[2][];
        private float[][] hitolloadvalue = new float[2][];
        private float[][] lotolloadvalue = new float[2][];

        private StringBuilder sb = new StringBuilder();

        public bool loadchanged = false;
        /// <summary>
        /// Full-scale value of the impedance axis, passed to ImpVAxis.GetPointForImp.
        /// UserControl_Loaded and range_SelectionChanged set it from the ranges table.
        /// </summary>
        private double range = 10000;
        private LoadControl[] LoadControls = new LoadControl[2];
        public Bodeplot bodeplot = null;
        private int channel = 0;
        
        public static RoutedCommand CopySpeakerCommand = new RoutedCommand("CopySpeakerCommand", typeof(LoadWindow));
        public static RoutedCommand PasteSpeakerCommand = new RoutedCommand("PasteSpeakerCommand", typeof(LoadWindow));

        /// <summary>
        /// Selectable axis ranges. The combo box index into this table is what gets persisted in
        /// globaldevicedata.ui.range; for example, index 3 selects 500.
        /// </summary>
        private int[] ranges = new [] { 50, 100, 200, 500, 1000, 2000, 5000, 10000 };

        /// <summary>
        /// Maps the XAML plot lines to channel-indexed arrays so the update methods can address
        /// them by channel number.
        /// </summary>
        public LoadWindow()
        {
            this.InitializeComponent();                        
            LoadControls[0] = load1;
            LoadControls[1] = load2;
            polyline[0] = p01;
            polyline[1] = p11;
            refpolyline[0] = p02;
            refpolyline[1] = p12;            
            tolpolyline[0] = p03;
            tolpolyline[1] = p13;
        }
        void InitializeControl(double w, double h)
        {
        }
        /// <summary>
        /// Stays false until UserControl_Loaded finishes. Setting rangectrl.SelectedIndex during
        /// loading therefore does not run the redraw and state write in range_SelectionChanged.
        /// </summary>
        bool enable_events = false;
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            showloadplotbtn[0] = showloadplota;
            showloadplotbtn[1] = showloadplotb;
            showreferencebtn[0] = showreferenceplota;
            showreferencebtn[1] = showreferenceplotb;
            clearbtn[0] = cleara;
            clearbtn[1] = clearb;
            importbtn[0] = imprefa;
            importbtn[1] = imprefb;
            exportbtn[0] = exprefa;
            exportbtn[1] = exprefb;
            setrefbtn[0] = setrefa;
            setrefbtn[1] = setrefb;
            clearrefbtn[0] = clearrefa;
            clearrefbtn[1] = clearrefb;

            // Channel 0 gets the green label style and channel 1 the orange one, matching the two
            // curve colours.
            LoadControls[0].loadlabel.Style = (Style)FindResource("GreenLabelStyle");
            LoadControls[1].loadlabel.Style = (Style)FindResource("OrangeLabelStyle");
            if (globaldevicedata != null)
            {
                // The stored range index restores the last axis range. When no device data is
                // assigned, index 0 (a range of 50) is used.
                rangectrl.SelectedIndex = (int)globaldevicedata.ui.range;
            }
            else
            {
                rangectrl.SelectedIndex = 0;
            }
            range = YAxis.Range = ranges[rangectrl.SelectedIndex];            
            for (int c = 0; c < 2; c++)
            {
                if (globaldevicedata != null)
                {
                    if (globaldevicedata.hdev!= 0)
                    {                        
                        // Sweep parameters are pushed into the controls only when a device handle
                        // is open.
                        LoadControls[c].SetParameter(ref globaldevicedata.sweepresult.r[c].sweepreq);                        
                    }
                }
                showloadplotbtn[c].IsChecked = globaldevicedata.ui.showmeas[c];
                showreferencebtn[c].IsChecked = globaldevicedata.ui.showref[c];
                polyline[c].Visibility = globaldevicedata.ui.showmeas[c] ? Visibility.Visible : Visibility.Hidden;
                refpolyline[c].Visibility = globaldevicedata.ui.showref[c] ? Visibility.Visible : Visibility.Hidden;
                tolpolyline[c].Visibility = globaldevicedata.ui.showref[c] ? Visibility.Visible : Visibility.Hidden;
                // Data-dependent buttons start disabled. SetSweepResult below enables them again
                // if measurement or reference data already exist for the channel.
                exportbtn[c].IsEnabled = clearrefbtn[c].IsEnabled = setrefbtn[c].IsEnabled = clearbtn[c].IsEnabled = false;
                SetSweepResult(c);
            }
            SetOnline();
            enable_events = true;
        }

        /////////////////////////////
        // Polyline
        static double LOG20 = Math.Log10(20);
        /// <summary>
        /// Sweep index i maps to the frequency 10^(LOG20 + i*DLOG). With 150 points, DLOG = 3/149 ≈
        /// 0.02013 decades, so i = 0 is 20 Hz and i = 149 is 20 kHz.
        /// </summary>
        static double LOG20K = Math.Log10(20000);
        static double LOG20K20 = LOG20K - LOG20;
        static int N_MEASUREPOINTS = 150;
        static double DLOG = LOG20K20 / (N_MEASUREPOINTS - 1);

        void UpdatePlotIfSweepActive(int c)
        {
            LoadControls[c].CheckState(globaldevicedata.sweepresult.r[c].sweepreq.i != 0);
            // A level of -128 marks a channel without a measurement. Each enabled flag is written
            // only when it differs (the XOR tests), and the clear and set-reference buttons follow
            // the plot toggle.
            if (showloadplotbtn[c].IsEnabled ^ (globaldevicedata.sweepresult.r[c].sweepreq.level != -128))
            {
                showloadplotbtn[c].IsEnabled = globaldevicedata.sweepresult.r[c].sweepreq.level != -128;
            }
            if (clearbtn[c].IsEnabled ^ showloadplotbtn[c].IsEnabled)
            {
                clearbtn[c].IsEnabled = showloadplotbtn[c].IsEnabled;
            }
            if (setrefbtn[c].IsEnabled ^ showloadplotbtn[c].IsEnabled)
            {
                setrefbtn[c].IsEnabled = showloadplotbtn[c].IsEnabled;
            }
            LoadControls[c].SetParameter(ref globaldevicedata.sweepresult.r[c].sweepreq);
            // Start and stop frequencies become point indices by truncation. For example, a 100 Hz
            // start gives (2 - 1.301)/0.02013 ≈ 34.7, so istart = 34.
            int istart = (int)((Math.Log10(globaldevicedata.sweepresult.r[c].sweepreq.sweepstart) - LOG20) / DLOG);
            int istop = (int)((Math.Log10(globaldevicedata.sweepresult.r[c].sweepreq.sweepstop) - LOG20) / DLOG);
            // While sweepreq.i is positive it replaces the stop index, so the curve ends at that
            // point.
            if (globaldevicedata.sweepresult.r[c].sweepreq.i > 0)
            {
                istop = globaldevicedata.sweepresult.r[c].sweepreq.i;
            }
            // The old curve is cleared before the zero checks, so a sweep with a zero start, stop
            // or step count leaves an empty plot. In that case the indices computed above from
            // log10(0) are never used.
            polyline[c].Points.Clear();
            if (globaldevicedata.sweepresult.r[c].sweepreq.sweepstart == 0.0F || globaldevicedata.sweepresult.r[c].sweepreq.sweepstop == 0.0F || globaldevicedata.sweepresult.r[c].sweepreq.steps == 0)
                return;
            for (int i = istart; i <= istop; i++)
            {
                float u = globaldevicedata.sweepresult.r[c].measpts[i].u;
                float ii = globaldevicedata.sweepresult.r[c].measpts[i].i;
                // Impedance is voltage divided by current. Points with zero or negative current
                // are not added, so 0/0 or infinite values never reach the polyline.
                float z = u / ii;
                double f = Math.Pow(10.0, LOG20 + i * DLOG);
                int x = DSP.FA.GetPointForFreq((int)loadplot.Width, f);
                double y = ImpVAxis.GetPointForImp(loadplot.Height, z, range);
                if (ii > 0)
                {
                    polyline[c].Points.Add(new Point((double)x, y));
                }
            }
            polyline[c].InvalidateMeasure();
        }

        void UpdateRefPlotIfSweepActive(int c)
        {
            // Same pattern as the measured curve, applied to the reference: a level of -128 means
            // no reference. The export and clear-reference buttons follow the reference toggle.
            if (showreferencebtn[c].IsEnabled ^ (globaldevicedata.sweepresult.r[c].refsweepreq.level != -128))
            {
                showreferencebtn[c].IsEnabled = globaldevicedata.sweepresult.r[c].refsweepreq.level != -128;
            }
            if (exportbtn[c].IsEnabled ^ showreferencebtn[c].IsEnabled)
            {
                exportbtn[c].IsEnabled = showreferencebtn[c].IsEnabled;
            }
            if (clearrefbtn[c].IsEnabled ^ showreferencebtn[c].IsEnabled)
            {
                clearrefbtn[c].IsEnabled = showreferencebtn[c].IsEnabled;
            }
            refpolyline[c].Points.Clear();
            tolpolyline[c].Points.Clear();
            int istart = (int)((Math.Log10(globaldevicedata.sweepresult.r[c].refsweepreq.sweepstart) - LOG20) / DLOG);
            int istop = (int)((Math.Log10(globaldevicedata.sweepresult.r[c].refsweepreq.sweepstop) - LOG20) / DLOG);            
            if (globaldevicedata.sweepresult.r[c].refsweepreq.sweepstart == 0.0F || globaldevicedata.sweepresult.r[c].refsweepreq.sweepstop == 0.0F || globaldevicedata.sweepresult.r[c].refsweepreq.steps == 0)
                return;
            // The tolerance percentage becomes a log10 offset scaled so that 50 % equals a factor
            // of 2. For example, tol = 25 gives 0.5 * 0.301 = 0.1505, a factor of about 1.41 above
            // and below the reference.
            float lg_tol = (float)(globaldevicedata.sweepresult.tol / 50.0F * Math.Log10(2));
            // fex sets the half-width, in sweep points, of the window across which each limit
            // looks at its neighbours.
            float filtercoif = globaldevicedata.sweepresult.fex;
            int ntableresolution = 10;
            // Only the first 20 entries are filled, with sqrt(1 - (i/10)^2) for i = -10..9. This
            // is a half-ellipse profile rising from 0 to 1 at the centre entry k = 10. The window
            // loops below step k through these entries as pos crosses the window in filtercoif/10
            // steps.
            float[] sintable = new float[2 * ntableresolution * 4];
            int k = 0;
            for (int i = -ntableresolution; i < ntableresolution; i++)
            {
                sintable[k] = (float)Math.Sin(Math.Acos((double)i / ntableresolution));
                k++;
            }
            // All three arrays have n = istop - istart + 1 entries, one per drawn point.
            refloadvalue[c] = new float[istop - istart + 1];
            hitolloadvalue[c] = new float[istop - istart + 1];
            lotolloadvalue[c] = new float[istop - istart + 1];
            for (int i = istart; i <= istop; ++i)
            {
                float u = globaldevicedata.sweepresult.r[c].refmeaspts[i].u;
                float ii = globaldevicedata.sweepresult.r[c].refmeaspts[i].i;
                float z = u / ii;
                double f = Math.Pow(10.0, LOG20 + i * DLOG);

                int x = DSP.FA.GetPointForFreq((int)loadplot.Width, f);                
                double y = ImpVAxis.GetPointForImp(loadplot.Height, z, range);

                // A NaN impedance (from 0/0) is not drawn, but it is still stored below in log
                // form.
                if(!float.IsNaN(z))
                {
                    refpolyline[c].Points.Add(new Point((double)x, y));
                }
 
                // Values stay in log10(ohms) until the widening passes finish, so the tolerance is
                // a constant ratio rather than a constant ohm offset.
                z = (float)Math.Log10(z);
                refloadvalue[c][i - istart] = z;
                hitolloadvalue[c][i - istart] = z + lg_tol;
                lotolloadvalue[c][i - istart] = z - lg_tol;
            }
            int n = istop - istart + 1;
            // Widens the upper limit where the reference changes steeply. For each point, an
            // elliptical cap of height lg_tol and half-width filtercoif hangs below hi and reaches
            // the reference value at the window centre. Wherever the interpolated reference in the
            // window rises above that cap, hi is raised by the largest excess. Limits are raised
            // in place as i advances, so slopes read at earlier positions already include their
            // widening. The last point (istop) is not widened.
            for(int i=istart; i<istop; ++i)
            {
                k = 0;
                float filter_pos;
                float limit = 0.0F, lim2;
                float LogAtmp = hitolloadvalue[c][i - istart];
                for (float pos = (float)(i - istart - filtercoif); pos < i - istart + filtercoif; pos += (float)filtercoif / ntableresolution)
                {
                    // Window positions before the first point, or with no following point, are
                    // skipped but still advance k. This keeps the table entry aligned with the
                    // window position.
                    if (pos < 0.0F || pos >= (float)n)
                    {
                        k++;
                        continue;
                    }
                    int pos_i = (int)pos;
                    float AframsLog = hitolloadvalue[c][pos_i];
                    int k2 = pos_i + 1;
                    if (k2 >= n)
                    {
                        k++;
                        continue;
                    }
                    float AnextframsLog = hitolloadvalue[c][k2];
                    // The reference at the fractional position is estimated as ref at pos_i plus
                    // the slope between the two neighbouring limit values times the fractional
                    // part of pos.
                    float Aobjflt2Log = ((AnextframsLog - AframsLog) / (k2 - pos_i)) * (pos - pos_i) + refloadvalue[c][pos_i];
                    filter_pos = LogAtmp + lg_tol * -sintable[k];
                    float _f = (Aobjflt2Log - filter_pos);
                    lim2 = _f;
                    if (lim2 > 0.0F)
                    {
                        if (lim2 > limit)
                        {
                            limit = lim2;
                        }
                    }
                    k++;
                }
                hitolloadvalue[c][i - istart] += limit;
            }
            // Mirror of the upper pass for the lower limit. The cap now rises above lo, and lo is
            // lowered by the largest amount the reference dips below that cap.
            for (int i = istart; i < istop; ++i)
            {
                k = 0;
                float filter_neg;
                float limit = 0.0F, lim2;
                float LogAtmp = lotolloadvalue[c][i - istart];
                for (float pos = (float)(i - istart - filtercoif); pos < i - istart + filtercoif; pos += (float)filtercoif / ntableresolution)
                {
                    if (pos < 0.0F || pos >= (float)n)
                    {
                        k++;
                        continue;
                    }
                    int pos_i = (int)pos;
                    float AframsLog = lotolloadvalue[c][pos_i];
                    int k2 = pos_i + 1;
                    if (k2 >= n)
                    {
                        k++;
                        continue;
                    }
                    float AnextframsLog = lotolloadvalue[c][k2];
                    float Aobjflt2Log = ((AnextframsLog - AframsLog) / (k2 - pos_i)) * (pos - pos_i) + refloadvalue[c][pos_i];
                    filter_neg = LogAtmp + lg_tol * sintable[k];
                    float _f = (filter_neg - Aobjflt2Log);
                    lim2 = _f;
                    if (lim2 > 0.0F)
                    {
                        if (lim2 > limit)
                        {
                            limit = lim2;
                        }
                    }
                    k++;
                }
                lotolloadvalue[c][i - istart] -= limit;
            }
            // Converts all three curves back from log10 to ohms for the axis helper.
            for (int i = 0; i < n; i++)
            {
                refloadvalue[c][i] = (float)Math.Pow(10.0, refloadvalue[c][i]);
                hitolloadvalue[c][i] = (float)Math.Pow(10.0, hitolloadvalue[c][i]);
                lotolloadvalue[c][i] = (float)Math.Pow(10.0, lotolloadvalue[c][i]);
            }
            // The upper edge is added left to right and the lower edge right to left, then the
            // first point is appended. Together these make tolpolyline trace one closed outline
            // around the band.
            for (int i = istart; i <= istop; ++i)
            {
                double f = Math.Pow(10.0, LOG20 + i * DLOG);
                int x = DSP.FA.GetPointForFreq((int)loadplot.Width, f);
                double y = ImpVAxis.GetPointForImp(loadplot.Height, hitolloadvalue[c][i - istart], range);
                if (!Double.IsNaN(y))
                {
                    tolpolyline[c].Points.Add(new Point((double)x, y));
                }
            }
            for (int i = istop; i >= istart; --i)
            {
                double f = Math.Pow(10.0, LOG20 + i * DLOG);
                int x = DSP.FA.GetPointForFreq((int)loadplot.Width, f);
                double y = ImpVAxis.GetPointForImp(loadplot.Height, lotolloadvalue[c][i - istart], range);
                if (!Double.IsNaN(y))
                {
                    tolpolyline[c].Points.Add(new Point((double)x, y));
                }
            }
            if(tolpolyline[c].Points.Count > 0)
            {
                tolpolyline[c].Points.Add(new Point(tolpolyline[c].Points[0].X, tolpolyline[c].Points[0].Y));
            }
        }
        /// <summary>
        /// Seconds since boot at the last refresh of each of the two throttled methods. Each method
        /// keeps its own value so both can run within the same second.
        /// </summary>
        private int timestamp1_s = 0;
        private int timestamp2_s = 0;
        public void SetLoadData()
        {           
            // Masking the sign bit keeps the tick count non-negative after wraparound. The method
            // refreshes at most once per whole-second value, and further calls within that second
            // return at once.
            int t = (Environment.TickCount & Int32.MaxValue) / 1000;
            if (timestamp1_s == t)
            {
                return;
            }
            timestamp1_s = t;

            for (int c = 0; c < 2; c++)
            {
                // float.MaxValue marks an impedance with no valid reading, which is displayed as a
                // dash.
                if (globaldevicedata.supermeter_reading.output[c].z == float.MaxValue)
                {
                    LoadControls[c].loadvalue.Content = "-";
                }
                else
                {
                    LoadControls[c].loadvalue.Content = globaldevicedata.supermeter_reading.output[c].z.ToString("F01") + " Ohm";
                }                
                LoadControls[c].uvalue.Content = globaldevicedata.supermeter_reading.output[c].u.ToString("F01") + " V";
                LoadControls[c].ivalue.Content = globaldevicedata.supermeter_reading.output[c].i.ToString("F01") + " A";
                // Bit 11 of the output state flags decides the validity shown by SetZValid.
                LoadControls[c].SetZValid(BIT.getonebit(ref globaldevicedata.supermeter_reading.output[c].stateflags, 11));
            }
        }
        /// <summary>
        /// Throttled like SetLoadData, but with its own timestamp. It passes the current, minimum
        /// and maximum impedance of each channel.
        /// </summary>
        public void SetLoadMinMax()
        {
            int t = (Environment.TickCount & Int32.MaxValue) / 1000;
            if (timestamp2_s == t)
            {
                return;
            }
            timestamp2_s = t;
            for (int i=0; i<2; i++)
            {
                LoadControls[i].SetLoadMinMax(globaldevicedata.supermeter_reading.output[i].z, globaldevicedata.supermeter_reading.output[i].z_min, globaldevicedata.supermeter_reading.output[i].z_max);
            }
        }

        /// <summary>
        /// Sweep start buttons are enabled only while supervision reports the device online, and
        /// each is written only when its state changes.
        /// </summary>
        public void SetOnline()
        {
            bool online = globaldevicedata.supervision.online != 0 ? true : false;

            if (load1.sweepstartbutton.IsEnabled != online)
            {
                load1.sweepstartbutton.IsEnabled = online;
            }
            if (load2.sweepstartbutton.IsEnabled != online)
            {
                load2.sweepstartbutton.IsEnabled = online;
            }
        }

        /// <summary>
        /// Copies each channel's stored load range limits into its LoadControl.
        /// </summary>
        public void SetLoadRange()
        {            
            for (int c = 0; c < 2; c++)
            {
                LoadControls[c].SetLoadRange(globaldevicedata.devicesetting.oc[c].loadrange.min, globaldevicedata.devicesetting.oc[c].loadrange.max);
            }
        }        
        /// <summary>
        /// Rewrites the tolerance text from the stored value when the two differ, then redraws the
        /// measured and reference curves of channel c. It is called once per channel on load and
        /// after every range change.
        /// </summary>
        public void SetSweepResult(int c)
        {
            if (tolctrl.Text != globaldevicedata.sweepresult.tol.ToString())
            {
                tol(ref tolctrl, ref globaldevicedata.sweepresult.tol, globaldevicedata.sweepresult.tol);
            }                     
            UpdatePlotIfSweepActive(c);
            UpdateRefPlotIfSweepActive(c);
        }

        // Channel Selection 
        private void channel_Click(object sender, RoutedEventArgs e)
        {
            // The radio button Tag holds the channel index, 0 or 1.
            int c = int.Parse((sender as RadioButton).Tag.ToString());
            this.Channel = c;
        }
        public void BringSpeakerToForeground(int c)
        {
            bodeplot.ActiveChannel = c;
        }
        /// <summary>
        /// Setting Channel also brings that channel to the front of bodeplot, which must already be
        /// assigned.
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
                BringSpeakerToForeground(value);
            }
        }

        public void CopySpeakerCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopySpeakerCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        public void PasteSpeakerCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Paste is reported as never available, so any UI bound to PasteSpeakerCommand stays
            // disabled.
            e.CanExecute = false;
        }

        public void PasteSpeakerCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        private void pastespeaker_Click(object sender, RoutedEventArgs e)
        {
            MenuItem menuitem = sender as MenuItem;
            int c = int.Parse(menuitem.Tag.ToString());
        }

        private void copyspeaker_Click(object sender, RoutedEventArgs e)
        {
            MenuItem menuitem = sender as MenuItem;
            int c = int.Parse(menuitem.Tag.ToString());
        }

        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {           
        }

        /// <summary>
        /// Stores the sweep parameters from the event in globaldevicedata.sweep and, with a device
        /// open, sends them for the channel in the sender's Tag.
        /// </summary>
        private void load_Parameter(object sender, RoutedEventArgs e)
        {
            LoadParameterEventArgs params1 = e as LoadParameterEventArgs;
            LoadControl loadcontrol = sender as LoadControl;
            int c = int.Parse(loadcontrol.Tag.ToString());
            globaldevicedata.sweep = params1.sweep;            
            if (globaldevicedata.hdev != 0)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.SWEEPRESULT, c, 0, ref globaldevicedata.sweep);
            }                
        }

        /// <summary>
        /// Updates only this channel's min and max in devicesetting, but the whole settings struct
        /// is passed to the native call.
        /// </summary>
        private void loadrange_Parameter(object sender, RoutedEventArgs e)
        {
            LoadrangeParameterEventArgs params1 = e as LoadrangeParameterEventArgs;
            LoadControl loadcontrol = sender as LoadControl;
            int c = int.Parse(loadcontrol.Tag.ToString());
            globaldevicedata.devicesetting.oc[c].loadrange.min = params1.loadrange.min;
            globaldevicedata.devicesetting.oc[c].loadrange.max = params1.loadrange.max;
            if(globaldevicedata.hdev != 0)
            {                
                fnPtrCommand(globaldevicedata.hdev, CMD.LOADRANGE, c, 0, ref globaldevicedata.devicesetting);
            }
        }        

        /// <summary>
        /// Asks the device to reset the load measurement for the channel; this command carries no
        /// payload.
        /// </summary>
        private void resetloadrange_Parameter(object sender, RoutedEventArgs e)
        {
            LoadControl loadcontrol = sender as LoadControl;
            int c = int.Parse(loadcontrol.Tag.ToString());
            if(globaldevicedata.hdev != 0)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.RESETLOADMEAS, c, 0, IntPtr.Zero);
            }
        }
        /// <summary>
        /// Collects digits, ignores spaces and stops at the first other character before parsing.
        /// "12 %" yields 12 and "1 2" yields 12. Text starting with "-" or a letter leaves nothing
        /// to parse, so the method returns false, as it does for a digit run that overflows Int32.
        /// </summary>
        bool GetIntFromString(ref string s, out int ival)
        {
            ival = 0;
            string sval = "";
            foreach (char c in s)
            {
                if ((c >= '0' && c <= '9'))
                {
                    sval += c;
                }
                else if (c == ' ')
                {
                    // ignore
                }
                else
                {
                    break;
                }
            }
            return Int32.TryParse(sval, System.Globalization.NumberStyles.AllowLeadingWhite | System.Globalization.NumberStyles.AllowTrailingWhite |
            System.Globalization.NumberStyles.AllowLeadingSign | System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.InvariantCulture, out ival);
        }
        /// <summary>
        /// Writes ival to globaldevicedata.sweepresult.tol and shows it as, for example, "10 %"
        /// using invariant culture.
        /// </summary>
        void tol(ref UpDownControl control, ref int parameter, int ival)
        {
            globaldevicedata.sweepresult.tol = ival;
            string s = ival.ToString(System.Globalization.CultureInfo.InvariantCulture) + " %";
            control.Text = s;
        }
        /// <summary>
        /// The parsed text only decides validity; the step starts from the stored tolerance. The
        /// result is clamped to 5..50, so stepping down from 5 stays at 5. Both reference bands are
        /// then rebuilt and the value is sent with channel 0, since the tolerance is shared by both
        /// channels.
        /// </summary>
        private void tol_ValueDown(object sender, RoutedEventArgs e)
        {
            UpDownControl control = sender as UpDownControl;
            int ival;
            string s = control.Text;
            if (GetIntFromString(ref s, out ival))
            {
                ival = globaldevicedata.sweepresult.tol;
                ival--;
                if (ival < 5)
                    ival = 5;
                else
                    if (ival > 50)
                        ival = 50;
                tol(ref control, ref globaldevicedata.sweepresult.tol, ival);
                UpdateRefPlotIfSweepActive(0);
                UpdateRefPlotIfSweepActive(1);
                if (globaldevicedata.hdev != 0)
                {
                    fnPtrCommand(globaldevicedata.hdev, CMD.TOLERANCE, 0, 0, globaldevicedata.sweepresult.tol);
                }
            }
            else
            {
                tol(ref control, ref globaldevicedata.sweepresult.tol, globaldevicedata.sweepresult.tol);
            }
        }

        /// <summary>
        /// Mirror of tol_ValueDown: increments the stored tolerance, so stepping up from 50 stays
        /// at 50.
        /// </summary>
        private void tol_ValueUp(object sender, RoutedEventArgs e)
        {
            UpDownControl control = sender as UpDownControl;
            int ival;
            string s = control.Text;
            if (GetIntFromString(ref s, out ival))
            {
                ival = globaldevicedata.sweepresult.tol;
                ival++;
                if (ival < 5)
                    ival = 5;
                else
                    if (ival > 50)
                        ival = 50;
                tol(ref control, ref globaldevicedata.sweepresult.tol, ival);
                UpdateRefPlotIfSweepActive(0);
                UpdateRefPlotIfSweepActive(1);
                if (globaldevicedata.hdev != 0)
                {
                    fnPtrCommand(globaldevicedata.hdev, CMD.TOLERANCE, 0, 0, globaldevicedata.sweepresult.tol);
                }
            }
            else
            {
                tol(ref control, ref globaldevicedata.sweepresult.tol, globaldevicedata.sweepresult.tol);
            }
        }

        /// <summary>
        /// Uses the typed value itself, clamped to 5..50, so "70 %" becomes 50. Unparsable text is
        /// replaced with the stored value.
        /// </summary>
        private void tol_ValueChanged(object sender, RoutedEventArgs e)
        {
            UpDownControl control = sender as UpDownControl;
            int ival;
            string s = control.Text;
            if (GetIntFromString(ref s, out ival))
            {
                if (ival < 5)
                    ival = 5;
                else
                    if (ival > 50)
                        ival = 50;
                tol(ref control, ref globaldevicedata.sweepresult.tol, ival);
                UpdateRefPlotIfSweepActive(0);
                UpdateRefPlotIfSweepActive(1);
                if (globaldevicedata.hdev != 0)
                {
                    fnPtrCommand(globaldevicedata.hdev, CMD.TOLERANCE, 0, 0, globaldevicedata.sweepresult.tol);
                }
            }
            else
            {
                tol(ref control, ref globaldevicedata.sweepresult.tol, globaldevicedata.sweepresult.tol);
            }
        }

        /// <summary>
        /// Discards the edit by redisplaying the stored tolerance.
        /// </summary>
        private void tol_ValueCancelled(object sender, RoutedEventArgs e)
        {
            UpDownControl control = sender as UpDownControl;
            tol(ref control, ref globaldevicedata.sweepresult.tol, globaldevicedata.sweepresult.tol);
        }
        
        /// <summary>
        /// Ignored until loading finishes. Stores the selected index and redraws both channels
        /// against the new axis full scale.
        /// </summary>
        private void range_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if(enable_events)
            {
                ComboBox combobox = sender as ComboBox;
                range = YAxis.Range = ranges[combobox.SelectedIndex];
                globaldevicedata.ui.range = (uint)(combobox.SelectedIndex);
                SetSweepResult(0);
                SetSweepResult(1);
            }
        }

        /// <summary>
        /// This and the next four handlers send their command for the channel in the button Tag,
        /// passing the shared sweep struct. Nothing is redrawn here.
        /// </summary>
        private void clear_Click(object sender, RoutedEventArgs e)
        {
            Button button = sender as Button;
            int c = int.Parse(button.Tag.ToString());
            if (globaldevicedata.hdev != 0)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.CLEAR, c, 0, ref globaldevicedata.sweep);
            }
        }
        
        private void impref_Click(object sender, RoutedEventArgs e)
        {
            Button button = sender as Button;
            int c = int.Parse(button.Tag.ToString());
            if (globaldevicedata.hdev != 0)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.IMPREF, c, 0, ref globaldevicedata.sweep);
            }
        }
        
        private void expref_Click(object sender, RoutedEventArgs e)
        {
            Button button = sender as Button;
            int c = int.Parse(button.Tag.ToString());
            if (globaldevicedata.hdev != 0)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.EXPREF, c, 0, ref globaldevicedata.sweep);
            }
        }

        private void setref_Click(object sender, RoutedEventArgs e)
        {
            Button button = sender as Button;
            int c = int.Parse(button.Tag.ToString());
            if (globaldevicedata.hdev != 0)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.SETREF, c, 0, ref globaldevicedata.sweep);
            }
        }

        private void clearref_Click(object sender, RoutedEventArgs e)
        {
            Button button = sender as Button;
            int c = int.Parse(button.Tag.ToString());
            if (globaldevicedata.hdev != 0)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.CLEARREF, c, 0, ref globaldevicedata.sweep);
            }
        }

        /// <summary>
        /// Stores the toggle state in ui.showmeas, which UserControl_Loaded uses to restore it.
        /// </summary>
        private void showloadplot_Click(object sender, RoutedEventArgs e)
        {
            ToggleButton showloadbutton = sender as ToggleButton;
            int c = int.Parse(showloadbutton.Tag.ToString());
            
            polyline[c].Visibility = showloadbutton.IsChecked.GetValueOrDefault() ? Visibility.Visible : Visibility.Hidden;
            globaldevicedata.ui.showmeas[c] = showloadbutton.IsChecked.Value ;
        }

        /// <summary>
        /// Shows or hides the reference and tolerance lines together and persists the choice in
        /// ui.showref.
        /// </summary>
        private void showreferenceplot_Click(object sender, RoutedEventArgs e)
        {
            ToggleButton showrefbutton = sender as ToggleButton;
            int c = int.Parse(showrefbutton.Tag.ToString());
            tolpolyline[c].Visibility = refpolyline[c].Visibility = showrefbutton.IsChecked.GetValueOrDefault() ? Visibility.Visible : Visibility.Hidden;
            globaldevicedata.ui.showref[c] = showrefbutton.IsChecked.Value ;
        }
    }
}
