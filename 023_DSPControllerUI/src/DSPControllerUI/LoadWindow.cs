using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Shapes;
using System.Text;
using System.Runtime.InteropServices;

namespace DSPControllerUI
{
    public partial class LoadWindow : UserControl
    {
        public DEVICE globaldevicedata;
        public bool loadchanged;
        private bool enable_events;

        /// <summary>
        /// The frequency axis is logarithmic from 20 Hz to 20 kHz, so these constants are kept as
        /// base-10 logs. LOG20K20 is exactly 3 decades.
        /// </summary>
        private static double LOG20 = Math.Log10(20.0);
        private static double LOG20K = Math.Log10(20000.0);
        private static double LOG20K20 = LOG20K - LOG20;
        /// <summary>
        /// N_MEASUREPOINTS is how many points span those 3 decades. DLOG is the log step between
        /// neighbours: 3 / 149 ≈ 0.020134, so each index is a factor of about 1.0475 in frequency.
        /// </summary>
        private static int N_MEASUREPOINTS = 150;
        private static double DLOG = LOG20K20 / (double)(N_MEASUREPOINTS - 1);
        /// <summary>
        /// One polyline per output channel for the measured curve, the reference curve and the
        /// tolerance band. The index is the channel number, 0 to 7.
        /// </summary>
        private Polyline[] polyline = new Polyline[8];
        private Polyline[] refpolyline = new Polyline[8];
        private Polyline[] tolpolyline = new Polyline[8];
        /// <summary>
        /// Only slot 0 of these button arrays is ever filled (in UserControl_Loaded). They always
        /// act on the current Channel, not on a channel of their own.
        /// </summary>
        private ToggleButton[] showloadplotbtn = new ToggleButton[8];
        private ToggleButton[] showreferencebtn = new ToggleButton[8];
        private Button[] clearbtn = new Button[8];
        private Button[] importbtn = new Button[8];
        private Button[] exportbtn = new Button[8];
        private Button[] setrefbtn = new Button[8];
        private Button[] clearrefbtn = new Button[8];

        private float[] sweepconfiglevel = new float[8];
        private float[] sweepconfigstartfreq = new float[8];
        private float[] sweepconfigstopfreq = new float[8];

        /// <summary>
        /// The reference curve and the upper and lower band edges, in ohms, one array per channel.
        /// Each array is sized to the reference sweep's index span and rebuilt in
        /// UpdateRefPlotIfSweepActive.
        /// </summary>
        private float[][] refloadvalue = new float[8][];
        private float[][] hitolloadvalue = new float[8][];
        private float[][] lotolloadvalue = new float[8][];

        private StringBuilder sb = new StringBuilder();

        /// <summary>
        /// The upper end of the impedance axis. It must stay equal to
        /// ranges[rangectrl.SelectedIndex].
        /// </summary>
        private double range = 10000.0;

        private LoadControl[] loadcontrols = new LoadControl[1]; //not sure if really needed as an array but its easier with other modules
        public RadioButton[] outp = new RadioButton[8];

        /// <summary>
        /// These must be in the same order as the ComboBoxItems of rangectrl, because the selected
        /// index is used directly as the array index.
        /// </summary>
        private int[] ranges = { 50, 100, 200, 500, 1000, 2000, 5000, 10000, 100000 };

        public LoadWindow()
        {
            InitializeComponent();
            loadcontrols[0] = load1;

            outp[0] = out1;
            outp[1] = out2;
            outp[2] = out3;
            outp[3] = out4;
            outp[4] = out5;
            outp[5] = out6;
            outp[6] = out7;
            outp[7] = out8;

            polyline[0] = p01;
            polyline[1] = p11;
            polyline[2] = p21;
            polyline[3] = p31;
            polyline[4] = p41;
            polyline[5] = p51;
            polyline[6] = p61;
            polyline[7] = p71;

            refpolyline[0] = p02;
            refpolyline[1] = p12;
            refpolyline[2] = p22;
            refpolyline[3] = p32;
            refpolyline[4] = p42;
            refpolyline[5] = p52;
            refpolyline[6] = p62;
            refpolyline[7] = p72;

            tolpolyline[0] = p03;
            tolpolyline[1] = p13;
            tolpolyline[2] = p23;
            tolpolyline[3] = p33;
            tolpolyline[4] = p43;
            tolpolyline[5] = p53;
            tolpolyline[6] = p63;
            tolpolyline[7] = p73;
        }

        /// <summary>
        /// The button arrays are filled here rather than in the constructor. SetVisibility reads
        /// slot 0, so nothing may call it before these assignments.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            showloadplotbtn[0] = showloadplota;
            showreferencebtn[0] = showreferenceplota;
            clearbtn[0] = cleara;
            importbtn[0] = imprefa;
            exportbtn[0] = exprefa;
            setrefbtn[0] = setrefa;
            clearrefbtn[0] = clearrefa;
            UpdateLoadControl();

            // ui.range is kept as a combo index, not in ohms, and is converted through the ranges
            // array.
            if (globaldevicedata != null)
                rangectrl.SelectedIndex = (int)globaldevicedata.ui.range;
            else
                rangectrl.SelectedIndex = 0;
            range = YAxis.Range = ranges[rangectrl.SelectedIndex];

            // Each curve is first shown according to the stored ui flags. SetSweepResult then
            // rebuilds its points.
            for (int i = 0; globaldevicedata != null && i < 8; ++i)
            {
                polyline[i].Visibility = globaldevicedata.ui.showmeas[i] ? Visibility.Visible : Visibility.Hidden;
                refpolyline[i].Visibility = globaldevicedata.ui.showref[i] ? Visibility.Visible : Visibility.Hidden;
                tolpolyline[i].Visibility = globaldevicedata.ui.showref[i] ? Visibility.Visible : Visibility.Hidden;
                SetSweepResult(i);
            }
            if (globaldevicedata != null)
                SetOnline();

            // After the initial build only channel 0's curves stay visible. enable_events is set
            // last so that setting SelectedIndex above does not run range_SelectionChanged during
            // startup.
            for (int i = 1; i < 8; ++i)
            {
                polyline[i].Visibility = refpolyline[i].Visibility = tolpolyline[i].Visibility = Visibility.Hidden;
            }
            enable_events = true;
        }

        /// <summary>
        /// This rebuilds the measured curve of channel c. In nrofvalues_active_bits, bit 9 means a
        /// sweep is still running and the low 9 bits (0 to 511) hold how many points have arrived
        /// so far.
        /// </summary>
        void UpdatePlotIfSweepActive( int c)
        {
            bool sweep_active = ((globaldevicedata.measuredsweep[c].sweepresult.nrofvalues_active_bits & (1 << 9)) != 0);
            int nrofvalues_active_bits = globaldevicedata.measuredsweep[c].sweepresult.nrofvalues_active_bits & (511);
            // Only the selected channel drives the running indicator. A curve that is still
            // growing is drawn thick (3), and every other curve is drawn at 1.
            if (c == Channel)
            {
                if (sweep_active)
                {
                    loadcontrols[0].SetRunning(true);
                    polyline[c].StrokeThickness = 3;
                }
                else
                {
                    polyline[c].StrokeThickness = 1;
                    loadcontrols[0].SetRunning(false);
                }
            }
            else
            {
                polyline[c].StrokeThickness = 1;
            }

            // Each sweep frequency is turned into an index on the 150-point log grid, truncated
            // toward zero. For example, a start of 1 kHz gives (3 − 1.30103) / 0.020134 ≈ 84.4,
            // which becomes 84.
            int startidx = (int)(((Math.Log10(globaldevicedata.measuredsweep[c].sweepresult.sweepreq.sweepstart) - LOG20) / DLOG));
            int stopidx = (int)(((Math.Log10(globaldevicedata.measuredsweep[c].sweepresult.sweepreq.sweepstop) - LOG20) / DLOG));
            // While a sweep is running, the curve only goes up to the points received so far, not
            // the requested stop frequency.
            if (sweep_active) stopidx = startidx + nrofvalues_active_bits;

            polyline[c].Points.Clear();
            // Zero start, zero stop or zero steps means there is no result. The curve is left
            // empty after Clear.
            if (globaldevicedata.measuredsweep[c].sweepresult.sweepreq.sweepstart == 0.0f ||
                globaldevicedata.measuredsweep[c].sweepresult.sweepreq.sweepstop == 0.0f ||
                globaldevicedata.measuredsweep[c].sweepresult.sweepreq.steps == 0)
            {
                return;
            }

            // measpts is indexed from 0 at startidx. The grid index i is used only to get the
            // frequency back.
            for (int i = startidx; i <= stopidx; ++i)
            {
                float Z, I, U;
                U = globaldevicedata.measuredsweep[c].sweepresult.measpts[i - startidx].u;
                I = globaldevicedata.measuredsweep[c].sweepresult.measpts[i - startidx].i;
                Z = U / I;
                double freq = Math.Pow(10d, (LOG20 + ((double)i) * DLOG));

                int xp = DSP.FA.GetPointForFreq((int)loadplot.Width, freq);
                double yp = ImpVAxis.GetPointForImp(loadplot.Height, Z, range);

                // Points with zero or negative current are skipped because U/I would not give a
                // usable impedance. This leaves gaps in the curve instead of spikes.
                if (I > 0.0f)
                {
                    polyline[c].Points.Add(new Point(xp, yp));
                }
            }
            polyline[c].InvalidateMeasure();
            SetVisibility();
        }
        /// <summary>
        /// This rebuilds the reference curve and its tolerance band for channel c. SetTolerance
        /// runs first so the text box shows the tolerance used here.
        /// </summary>
        void UpdateRefPlotIfSweepActive(int c)
        {
            SetTolerance(c);

            int startidx = (int)(((Math.Log10(globaldevicedata.referencesweep[c].sweepresult.sweepreq.sweepstart) - LOG20) / DLOG));
            int stopidx = (int)(((Math.Log10(globaldevicedata.referencesweep[c].sweepresult.sweepreq.sweepstop) - LOG20) / DLOG));

            refpolyline[c].Points.Clear();
            tolpolyline[c].Points.Clear();
            if (globaldevicedata.referencesweep[c].sweepresult.sweepreq.sweepstart == 0.0f ||
                globaldevicedata.referencesweep[c].sweepresult.sweepreq.sweepstop == 0.0f ||
                globaldevicedata.referencesweep[c].sweepresult.sweepreq.steps == 0)
            {
                return;
            }

            // h is the half-width of the band, as a log10 offset. The tolerance percent is scaled
            // so that 50 % is one octave of impedance. For example, 10 % gives 0.0602, which is
            // about ×1.149 and ÷1.149. 50 % gives ×2 and ×0.5.
            float h = (float)(globaldevicedata.referencesweep[c].tolerance / 50.0f * Math.Log10(2.0));
            // This local range hides the axis field. The axis value is read below as this.range.
            float range = 0.0f;//local maximum value

            int nsteps = 10;
            float[] maxrange = new float[2 * nsteps * 4];
            int idx = 0;
            for (int step = -nsteps; step < nsteps; step++)
            {
                maxrange[idx] = (float)Math.Sin(Math.Acos((double)(c) / nsteps));
                idx++;
            }

            refloadvalue[c] = new float[stopidx - startidx + 1];
            hitolloadvalue[c] = new float[stopidx - startidx + 1];
            lotolloadvalue[c] = new float[stopidx - startidx + 1];
            for (int i = startidx; i <= stopidx; ++i)
            {
                float Z, I, U;
                U = globaldevicedata.referencesweep[c].sweepresult.measpts[i - startidx].u;
                I = globaldevicedata.referencesweep[c].sweepresult.measpts[i - startidx].i;
                Z = U / I;
                double freq = Math.Pow(10d, (LOG20 + ((double)i) * DLOG));
                int x = DSP.FA.GetPointForFreq((int)loadplot.Width, freq);
                double y = ImpVAxis.GetPointForImp(loadplot.Height, Z, this.range);
                if (I > 0.0f)
                    refpolyline[c].Points.Add(new Point(x, y));

                // The band is built in log10(Z) so that ±h is a fixed ratio. It is converted back
                // to ohms further down.
                Z = (float)Math.Log10(Z);
                refloadvalue[c][i - startidx] = Z; //avoid double transformation
                hitolloadvalue[c][i - startidx] = Z + h;
                lotolloadvalue[c][i - startidx] = Z - h;
            }

            // Two widening passes follow. Each one looks at neighbouring points of the band edge
            // and pushes the edge outward by the largest overshoot found, the upper edge up and
            // the lower edge down. Neither pass reaches the last point.
            int arraylength = stopidx - startidx + 1;
            for (int i = startidx; i < stopidx; i++)
            {
                idx = 0;
                float maxrange_z, maxrange_y, maxrangei;
                maxrangei = 0.0f;
                float maxrangeihi = hitolloadvalue[c][i - startidx];
                // The neighbourhood runs from i − range to i + range in steps of range / nsteps, and
                // the position is clamped to the array bounds. Linear interpolation is done only
                // where a next sample exists.
                for (float pos = i - range; pos < i + range; pos = pos + range / (nsteps))
                {
                    if ((pos >= 0.0f) && (pos < (float)arraylength))
                    {
                        int pos0 = (int)(pos);
                        float value_a = hitolloadvalue[c][pos0];
                        int pos1 = pos0 + 1;
                        if (pos1 < arraylength)
                        {
                            float value_b = hitolloadvalue[c][pos1];
                            //interpolation: I(x) = (I1 - I0) / (x1 - x0) * (x - x0) + I0
                            float value_last_x = (value_b - value_a) / (pos1 - pos0) * (pos - pos0) + refloadvalue[c][pos0];
                            maxrange_y = maxrangeihi + h * -maxrange[idx];
                            maxrange_z = value_last_x - maxrange_y;
                            if (maxrange_z > 0.0f && maxrange_z > maxrangei)
                            {
                                maxrangei = maxrange_z;
                            }
                        }
                    }
                    idx++;
                }
                // The upper edge can only move up, because maxrangei starts at 0 and only positive
                // overshoots are kept.
                hitolloadvalue[c][i - startidx] = hitolloadvalue[c][i - startidx] + maxrangei;
            }

            for (int i = startidx; i < stopidx; i++)
            {
                idx = 0;
                float maxrange_z, maxrange_y, maxrangei;
                maxrangei = 0.0f;
                float maxrangeilo = lotolloadvalue[c][i - startidx];
                for (float pos = i - range; pos < i + range; pos = pos + range / (nsteps))
                {
                    if ((pos >= 0.0f) && (pos < (float)(arraylength)))
                    {
                        int pos0 = (int)(pos);
                        float value_a = lotolloadvalue[c][pos0];
                        int pos1 = pos0 + 1;
                        if (pos1 < arraylength)
                        {
                            float value_b = lotolloadvalue[c][pos1];
                            //interpolation: I(x) = (I1 - I0) / (x1 - x0) * (x - x0) + I0
                            float value_last_x = (value_b - value_a) / (pos1 - pos0) * (pos - pos0) + refloadvalue[c][pos0];
                            maxrange_y = maxrangeilo + h * maxrange[idx];
                            maxrange_z = maxrange_y - value_last_x;
                            if (maxrange_z > 0.0 && maxrange_z > maxrangei)
                            {
                                maxrangei = maxrange_z;
                            }
                        }
                    }
                    idx++;
                }
                // The lower edge can only move down, for the same reason.
                lotolloadvalue[c][i - startidx] = lotolloadvalue[c][i - startidx] - maxrangei;
            }

            // The values are converted back from log10 to ohms. After this, refloadvalue and the
            // band arrays hold impedances, not logs.
            for (int i = 0; i < arraylength; i++)
            {
                refloadvalue[c][i] = (float)Math.Pow(10, refloadvalue[c][i]);
                hitolloadvalue[c][i] = (float)Math.Pow(10, hitolloadvalue[c][i]);
                lotolloadvalue[c][i] = (float)Math.Pow(10, lotolloadvalue[c][i]);
            }


            // The band is drawn as one closed polygon: the upper edge from low to high frequency,
            // then the lower edge back from high to low. The Fill of the tolerance polylines needs
            // this order.
            for (int i = startidx; i <= stopidx; ++i)
            {
                double freq = Math.Pow(10d, (LOG20 + ((double)i) * DLOG));
                int x = DSP.FA.GetPointForFreq((int)loadplot.Width, freq);
                double y = ImpVAxis.GetPointForImp(loadplot.Height, hitolloadvalue[c][i - startidx], this.range);
                // A point is dropped where GetPointForImp returns NaN, so the band can still be
                // drawn with fewer points.
                if (!double.IsNaN(y))
                    tolpolyline[c].Points.Add(new Point(x, y));
            }
            for (int i = stopidx; i >= startidx; --i)
            {
                double freq = Math.Pow(10d, (LOG20 + ((double)i) * DLOG));
                int x = DSP.FA.GetPointForFreq((int)loadplot.Width, freq);
                double y = ImpVAxis.GetPointForImp(loadplot.Height, lotolloadvalue[c][i - startidx], this.range);
                if (!double.IsNaN(y))
                    tolpolyline[c].Points.Add(new Point(x, y));
            }
            // Repeating the first point closes the outline back to its start.
            if (tolpolyline[c].Points.Count > 0)
            {
                tolpolyline[c].Points.Add(new Point(tolpolyline[c].Points[0].X, tolpolyline[c].Points[0].Y));
            }
            SetVisibility();
        }
        /// <summary>
        /// Only the selected channel's curves can be visible. A toggle button is enabled only when
        /// its sweep holds at least one point, and it shows checked only when it is enabled and the
        /// stored ui flag is set.
        /// </summary>
        private void SetVisibility()
        {
            for (int i = 0; i < globaldevicedata.nrofchannels; ++i)
            {
                if (i == Channel)
                {
                    showloadplotbtn[0].IsEnabled = ((globaldevicedata.measuredsweep[Channel].sweepresult.nrofvalues_active_bits & (511)) > 0);
                    showreferencebtn[0].IsEnabled = ((globaldevicedata.referencesweep[Channel].sweepresult.nrofvalues_active_bits & (511)) > 0);
                    //enable or disable the polyline displayed directly
                    showloadplotbtn[0].IsChecked = (showloadplotbtn[0].IsEnabled && globaldevicedata.ui.showmeas[Channel]);
                    showreferencebtn[0].IsChecked = (showreferencebtn[0].IsEnabled && globaldevicedata.ui.showref[Channel]);
                    refpolyline[i].Visibility = tolpolyline[i].Visibility = (bool)showreferencebtn[0].IsChecked ? System.Windows.Visibility.Visible : System.Windows.Visibility.Hidden;
                    polyline[i].Visibility = (bool)showloadplotbtn[0].IsChecked ? System.Windows.Visibility.Visible : System.Windows.Visibility.Hidden;
                    // Clear needs either curve to be present. Clear Ref needs a reference. Set Ref
                    // needs a measured curve.
                    cleara.IsEnabled = showloadplotbtn[0].IsEnabled || showreferencebtn[0].IsEnabled;
                    clearrefa.IsEnabled = showreferencebtn[0].IsEnabled;
                    setrefa.IsEnabled = showloadplotbtn[0].IsEnabled;
                }
                else
                {
                    refpolyline[i].Visibility = tolpolyline[i].Visibility = Visibility.Hidden;
                    polyline[i].Visibility = Visibility.Hidden;
                }
            }
        }

        /// <summary>
        /// The tolerance text box is rewritten only for the selected channel, and only when it
        /// differs. enable_events is false meanwhile, and that flag is checked only by
        /// range_SelectionChanged.
        /// </summary>
        private void SetTolerance(int c)
        {
            enable_events = false;
            if (c == Channel && tolctrl.Text != globaldevicedata.referencesweep[c].tolerance.ToString())
                tol(ref tolctrl, ref globaldevicedata.referencesweep[c].tolerance, globaldevicedata.referencesweep[c].tolerance);
            enable_events = true;
        }
        private int timestamp1_s = 0;
        public void SetLoadData()
        {
            // The label is refreshed at most once per whole second. TickCount is masked to a
            // non-negative value so the division stays non-negative when it wraps.
            int tm = (Environment.TickCount & Int32.MaxValue) / 1000;
            if (timestamp1_s == tm) return;
            timestamp1_s = tm;

            // The device reports float.MaxValue for z when there is no valid reading, and this is
            // shown as "-".
            if (globaldevicedata.supermeter_reading.output[Channel].z == float.MaxValue)
                loadcontrols[0].loadvalue.Content = "-";
            else
                loadcontrols[0].loadvalue.Content = globaldevicedata.supermeter_reading.output[Channel].z.ToString("F01") + " Ohm";
            loadcontrols[0].uvalue.Content = globaldevicedata.supermeter_reading.output[Channel].u.ToString("F01") + " V";
            loadcontrols[0].ivalue.Content = globaldevicedata.supermeter_reading.output[Channel].i.ToString("F01") + " A";
            loadcontrols[0].SetZValid(BIT.getonebit(ref globaldevicedata.supermeter_reading.output[Channel].stateflags,
                11/*READING_STATE_Z_BIT*/));
        }
        private int timestamp2_s = 0;
        public void SetLoadMinMax()
        {
            int tm = (Environment.TickCount & Int32.MaxValue) / 1000;
            if (timestamp2_s == tm) return;
            timestamp2_s = tm;
            loadcontrols[0].SetLoadMinMax(
                globaldevicedata.supermeter_reading.output[Channel].z,
                globaldevicedata.supermeter_reading.output[Channel].z_min,
                globaldevicedata.supermeter_reading.output[Channel].z_max);
        }
        public void SetOnline()
        {
            // The start-sweep button follows the online state. It is changed only on a transition.
            bool isonline = (globaldevicedata.supervision.online == 0) ? false : true;
            if (load1.sweepstartbutton.IsEnabled != isonline)
            {
                load1.sweepstartbutton.IsEnabled = isonline;
            }
        }
        public void SetLoadRange()
        {
            loadcontrols[0].SetLoadRange(globaldevicedata.devicesetting.oc[Channel].loadrange.min, globaldevicedata.devicesetting.oc[Channel].loadrange.max);
        }

        public void SetSweepResult()
        {
            for ( int c = 0; c < globaldevicedata.nrofchannels; ++c)
                SetSweepResult(c);
            SetVisibility();
        }
        /// <summary>
        /// The measured curve is rebuilt before the reference, then the visibility is applied.
        /// </summary>
        public void SetSweepResult(int c)
        {
            UpdatePlotIfSweepActive(c);
            UpdateRefPlotIfSweepActive(c);
            SetVisibility();
        }
        public void SetRefSweepResult(int c)
        {
            UpdateRefPlotIfSweepActive(c);
            SetVisibility();
        }

        private void channel_Click(object sender, RoutedEventArgs e)
        {
            RadioButton rb = sender as RadioButton;
            int t = Int32.Parse(rb.Tag.ToString());
            Channel = t;
        }
        
        private void UpdateLoadControl()
        {
            switch (Channel)
            {
                case 0:
                default:
                    loadcontrols[0].channellabel.Style = this.FindResource("GreenLabelStyle") as Style;
                    break;
                case 1:
                    loadcontrols[0].channellabel.Style = this.FindResource("OrangeLabelStyle") as Style;
                    break;
                case 2:
                    loadcontrols[0].channellabel.Style = this.FindResource("RedLabelStyle") as Style;
                    break;
                case 3:
                    loadcontrols[0].channellabel.Style = this.FindResource("YellowLabelStyle") as Style;
                    break;
                case 4:
                    loadcontrols[0].channellabel.Style = this.FindResource("LightBlueLabelStyle") as Style;
                    break;
                case 5:
                    loadcontrols[0].channellabel.Style = this.FindResource("MagentaLabelStyle") as Style;
                    break;
                case 6:
                    loadcontrols[0].channellabel.Style = this.FindResource("WhiteLabelStyle") as Style;
                    break;
                case 7:
                    loadcontrols[0].channellabel.Style = this.FindResource("GrayLabelStyle") as Style;
                    break;
            }
            loadcontrols[0].setSweepconfigLevel(sweepconfiglevel[Channel]);
            loadcontrols[0].setSweepconfigStartfreq(sweepconfigstartfreq[Channel]);
            loadcontrols[0].setSweepconfigStopfreq(sweepconfigstopfreq[Channel]);
        }
        public void setNrOfChannels()
        {
            if(globaldevicedata.tgx) {
                for (int i = 0; i < globaldevicedata.nrofchannels; ++i)
                {
                    outp[i].Content = globaldevicedata.tgxchannellabel[i].ToUpper();
                }
                loadcontrols[0].Caption = globaldevicedata.tgxchannellabel[Channel].ToUpper();
            }
            for (int i = globaldevicedata.nrofchannels; i < 8; ++i)
                outp[i].Visibility = Visibility.Hidden;

            SetVisibility();
        }

        /// <summary>
        /// Setting Channel refreshes the whole panel for that channel: the z-order, the caption,
        /// the meters, the curves, the sweep settings and the tolerance.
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
                BringPolylineToForeground(value);
            }
        }

        int channel = 0;


        public static RoutedCommand CopySpeakerCommand = new RoutedCommand("CopySpeakerCommand", typeof(LoadWindow));
        public void CopySpeakerCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }
        public void CopySpeakerCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }
        public static RoutedCommand PasteSpeakerCommand = new RoutedCommand("PasteSpeakerCommand", typeof(LoadWindow));
        public void PasteSpeakerCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = false;
        }
        public void PasteSpeakerCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }
        private void pastespeaker_Click(object sender, RoutedEventArgs e)
        {
            MenuItem rb = sender as MenuItem;
            int t = Int32.Parse(rb.Tag.ToString());
            
        }
        private void copyspeaker_Click(object sender, RoutedEventArgs e)
        {
            MenuItem rb = sender as MenuItem;
            int t = Int32.Parse(rb.Tag.ToString());
            
        }

        public void BringPolylineToForeground(int channel)
        {
            for ( int i = 0; i < globaldevicedata.nrofchannels; ++i)
                Panel.SetZIndex(polyline[i], (i == channel) ? (1) : (0));
            loadcontrols[0].Caption = globaldevicedata.tgx == true ? globaldevicedata.tgxchannellabel[channel].ToUpper() : globaldevicedata.ipxchannellabel[channel].ToUpper();
            SetLoadMinMax();
            SetLoadRange();
            SetLoadData();
            SetSweepResult(channel);
            SetOnline();

            loadcontrols[0].setSweepconfigLevel(sweepconfiglevel[Channel]);
            loadcontrols[0].setSweepconfigStartfreq(sweepconfigstartfreq[Channel]);
            loadcontrols[0].setSweepconfigStopfreq(sweepconfigstopfreq[Channel]);
            SetTolerance(Channel);
            SetVisibility();
            UpdateLoadControl();
        }
        /// <summary>
        /// The sweep settings are cached per channel so they can be shown again when that channel
        /// is selected. The control is updated only when c is the channel on screen.
        /// </summary>
        public void setSweepconfigLevel( int c, float val)
        {
            sweepconfiglevel[c] = val;
            if (c == Channel)
                loadcontrols[0].setSweepconfigLevel(val);
        }
        public void setSweepconfigStartfreq(int c, float val)
        {
            sweepconfigstartfreq[c] = val;
            if (c == Channel)
                loadcontrols[0].setSweepconfigStartfreq(val);
        }
        public void setSweepconfigStopfreq(int c, float val)
        {
            sweepconfigstopfreq[c] = val;
            if (c == Channel)
                loadcontrols[0].setSweepconfigStopfreq(val);
        }

        private void Window_IsVisibleChanged( object sender, DependencyPropertyChangedEventArgs e)
        {
            
        }

        private void load_Parameter(object sender, RoutedEventArgs e)
        {
            LoadParameterEventArgs ee = e as LoadParameterEventArgs;
            LoadControl con = sender as LoadControl;
            int tag = Int32.Parse(con.Tag.ToString());
            // Device commands are sent only when there is an open handle (hdev not 0). The local
            // state is still updated.
            if (globaldevicedata.hdev != 0)
                fnPtrCommand(globaldevicedata.hdev, CMD.SWEEPREQUEST, Channel, ee.start ? 1 : 0, ref ee.sweep);

        }
        private void loadrange_Parameter(object sender, RoutedEventArgs e)
        {
            LoadrangeParameterEventArgs ee = e as LoadrangeParameterEventArgs;
            LoadControl con = sender as LoadControl;
            int tag = Int32.Parse(con.Tag.ToString());
            //setting
            globaldevicedata.devicesetting.oc[Channel].loadrange.min = ee.loadrange.min;
            globaldevicedata.devicesetting.oc[Channel].loadrange.max = ee.loadrange.max;
            if (globaldevicedata.hdev != 0)
                fnPtrCommand(globaldevicedata.hdev, CMD.LOADRANGE, Channel, 0, ref globaldevicedata.devicesetting);
        }
       
        private void resetloadrange_Parameter(object sender, RoutedEventArgs e)
        {
            LoadControl con = sender as LoadControl;
            int tag = Int32.Parse(con.Tag.ToString());
            if (globaldevicedata.hdev != 0)
                fnPtrCommand(globaldevicedata.hdev, CMD.RESETLOADMEAS, Channel, 0, IntPtr.Zero);
        }

        

        /// <summary>
        /// This keeps the digits and skips spaces, and stops at the first other character. For
        /// example, "12 %" gives 12. Text with no digits gives an empty string, so TryParse fails.
        /// </summary>
        private bool GetIntFromString(ref string s, out int ival)
        {
            ival = 0;
            string sival = "";
            foreach (Char c in s)
            {
                if (c >= '0' && c <= '9')
                {
                    sival = sival + c;
                }
                else
                    if (c != ' ')
                    break;
            }
            return Int32.TryParse(sival,
              System.Globalization.NumberStyles.AllowLeadingSign
              | System.Globalization.NumberStyles.AllowThousands
              | System.Globalization.NumberStyles.AllowLeadingWhite
              | System.Globalization.NumberStyles.AllowTrailingWhite,
              System.Globalization.CultureInfo.InvariantCulture,
              out ival);
        }
        /// <summary>
        /// This writes the value into the stored tolerance of the current Channel and shows it as
        /// "N %".
        /// </summary>
        private void tol(ref QuasaRel.UpDownControl control, ref int parameter, int ival)
        {
            globaldevicedata.referencesweep[Channel].tolerance = ival;
            string text = ival.ToString(System.Globalization.CultureInfo.InvariantCulture) +" %";
            control.Text = text;
        }
        /// <summary>
        /// The parse only checks that the text is valid. The step starts from the stored tolerance,
        /// not from the typed text. The result is clamped to 5..50 %.
        /// </summary>
        private void tol_ValueDown(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;
            int ival; string s = control.Text;
            if (GetIntFromString(ref s, out ival))
            {
                ival = globaldevicedata.referencesweep[Channel].tolerance;
                ival--;
                if (ival < 5) ival = 5;
                else if (ival > 50) ival = 50;
                tol(ref control, ref globaldevicedata.referencesweep[Channel].tolerance, ival);
                UpdateRefPlotIfSweepActive(Channel);
                if (globaldevicedata.hdev != 0)
                    fnPtrCommand(globaldevicedata.hdev, CMD.TOLERANCE, Channel, 0, globaldevicedata.referencesweep[Channel].tolerance);
            }
            else
                tol(ref control, ref globaldevicedata.referencesweep[Channel].tolerance, globaldevicedata.referencesweep[Channel].tolerance);
        }
        private void tol_ValueUp(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;
            int ival; string s = control.Text;
            if (GetIntFromString(ref s, out ival))
            {
                ival = globaldevicedata.referencesweep[Channel].tolerance;
                ival++;
                if (ival < 5) ival = 5;
                else if (ival > 50) ival = 50;
                tol(ref control, ref globaldevicedata.referencesweep[Channel].tolerance, ival);
                UpdateRefPlotIfSweepActive(Channel);
                if (globaldevicedata.hdev != 0)
                    fnPtrCommand(globaldevicedata.hdev, CMD.TOLERANCE, Channel, 0, globaldevicedata.referencesweep[Channel].tolerance);
            }
            else
                tol(ref control, ref globaldevicedata.referencesweep[Channel].tolerance, globaldevicedata.referencesweep[Channel].tolerance);
        }
        /// <summary>
        /// A typed value is clamped to 5..50 %, the band is redrawn, and then it is sent to the
        /// device.
        /// </summary>
        private void tol_ValueChanged(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;
            int ival;
            string s = control.Text;
            if (GetIntFromString(ref s, out ival))
            {
                if (ival < 5) ival = 5;
                else if (ival > 50) ival = 50;
                tol(ref control, ref globaldevicedata.referencesweep[Channel].tolerance, ival);
                UpdateRefPlotIfSweepActive(Channel);
                if (globaldevicedata.hdev != 0)
                    fnPtrCommand(globaldevicedata.hdev, CMD.TOLERANCE, Channel, 0, globaldevicedata.referencesweep[Channel].tolerance);
            }
            else
                tol(ref control, ref globaldevicedata.referencesweep[Channel].tolerance, globaldevicedata.referencesweep[Channel].tolerance);
        }
        private void tol_ValueCancelled(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;
            tol(ref control, ref globaldevicedata.referencesweep[Channel].tolerance, globaldevicedata.referencesweep[Channel].tolerance);
        }

        /// <summary>
        /// The combo index is stored in ui.range, so that UserControl_Loaded can restore it.
        /// </summary>
        private void range_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)//this is used to stop the event when open the view
            {
                ComboBox combobox = sender as ComboBox;
                range = YAxis.Range = ranges[combobox.SelectedIndex];
                globaldevicedata.ui.range = (uint)combobox.SelectedIndex;
                SetSweepResult(Channel);
            }
        }

        private void clear_Click(object sender, RoutedEventArgs e)
        {
            if (globaldevicedata.hdev != 0)
                fnPtrCommand(globaldevicedata.hdev, CMD.CLEAR, Channel, 0, 0);
            SetVisibility();
        }
        private void impref_Click(object sender, RoutedEventArgs e)
        {
            Button b = sender as Button;
            int tag = Int32.Parse(b.Tag.ToString());
        }
        private void expref_Click(object sender, RoutedEventArgs e)
        {
            Button b = sender as Button;
            int tag = Int32.Parse(b.Tag.ToString());
        }
        private void setref_Click(object sender, RoutedEventArgs e)
        {
            if (globaldevicedata.hdev != 0)
                fnPtrCommand(globaldevicedata.hdev, CMD.SETREF, Channel, 0, globaldevicedata.referencesweep[Channel].tolerance);
            SetVisibility();
        }
        private void clearref_Click(object sender, RoutedEventArgs e)
        {
            if (globaldevicedata.hdev != 0)
                fnPtrCommand(globaldevicedata.hdev, CMD.CLEARREF, Channel, 0, 0);
            SetVisibility();
        }
        private void showloadplot_Click(object sender, RoutedEventArgs e)
        {
            ToggleButton b = sender as ToggleButton;
            globaldevicedata.ui.showmeas[Channel] = b.IsChecked == true;
            SetVisibility();
        }
        private void showreferenceplot_Click(object sender, RoutedEventArgs e)
        {
            ToggleButton b = sender as ToggleButton;
            globaldevicedata.ui.showref[Channel] = b.IsChecked == true;
            SetVisibility();
        }

        private void load1_GainLevel(object sender, RoutedEventArgs e)
        {
            GainLevelEventArgs ee = e as GainLevelEventArgs;
            fnFloatCommand(globaldevicedata.hdev, CMD.SWEEPCONFIGLEVEL, Channel, 0, ee.idx);
        }
        private void load1_StartFreq(object sender, RoutedEventArgs e)
        {
            StartFreqEventArgs ee = e as StartFreqEventArgs;
            fnFloatCommand(globaldevicedata.hdev, CMD.SWEEPCONFIGSTARTFREQ, Channel, 0, (float)ee.val);
        }
        private void load1_StopFreq(object sender, RoutedEventArgs e)
        {
            StopFreqEventArgs ee = e as StopFreqEventArgs;
            fnFloatCommand(globaldevicedata.hdev, CMD.SWEEPCONFIGSTOPFREQ, Channel, 0, (float)ee.val);
        }

        /// <summary>
        /// These overloads of the native entry point differ only in the type of the last argument:
        /// a sweep request, a raw pointer, an int or a float.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI")]
        static extern bool fnPtrCommand(Int64 h, CMD cmd, int c, int idx, ref MSWEEPMEASUREREQUEST sweeprequest);
        [DllImport("TGXRemoteAmpsUI")]
        static extern bool fnPtrCommand(Int64 h, CMD cmd, int c, int idx, IntPtr ptr);
        [DllImport("TGXRemoteAmpsUI")]
        static extern bool fnPtrCommand(Int64 h, CMD cmd, int c, int idx, int v);
        [DllImport("TGXRemoteAmpsUI")]
        static extern bool fnFloatCommand(Int64 h, CMD cmd, int c, int idx, float v);

        [DllImport("TGXRemoteAmpsUI")]
        static extern bool fnPtrCommand(Int64 h, CMD cmd, int c, int idx, ref MDEVICESETTING pds);
    }
}
