/*
 * Draws the frequency response of a chain of filter stages for every output channel and lets the
 * user drag handles on the plot to edit frequency, gain and quality. Response data is kept per
 * channel in PIXELS buffers. CalculateFilter computes one band from globaldevicedata, and
 * CalculateFilter0 combines the bands of one stage. CalculateFilter00 pushes a change down the
 * chain (input EQs, array EQ, channel EQ, crossover, FIR), with the Include*0 helpers seeding each
 * stage from the previous stage's total. UpdatePolyLine0 turns the stage chosen by Format into
 * screen points, as dB scaled by dbscaler or as wrapped phase, then moves the handles and the
 * optional sum curve; mouse handlers write new values, rerun that order and report through
 * BodeplotNotify. The last part keeps delay units and the delay temperature display in step with
 * the device data.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Effects;
using System.Windows.Shapes;
using System.Runtime.InteropServices;
using System.Diagnostics;

using System.IO;
using System.Linq;
using System.Text;

using System.Globalization;

namespace DSPControllerUI
{
    public partial class Bodeplot : UserControl
    {

        #region :::::::::: DATA / VARIABLES / ENUMS / STRUCTS ::::::::::

        /// <summary>
        /// Number of draggable ellipse handles; the 31 graphic EQ bands use one each, while the
        /// other views show a subset and hide the rest.
        /// </summary>
        private const int NROFFILTERPOINTS = 31;

        private const int NROFSINGLECURVES = 31;

        /// <summary>
        /// Device model shared with the rest of the program; it must be assigned before any
        /// calculation, mouse handler or most property setters run, since they dereference it
        /// without a null check. Only the ShowMagnitude, Show50db, ShowResult and ChangeFormat
        /// paths skip redrawing while it is null.
        /// </summary>
        public DEVICE globaldevicedata;

        /// <summary>
        /// Kind of notification passed through BodeplotNotify; this class itself only ever sets
        /// HIGHLIGHT, FREQGAIN and QUALITY.
        /// </summary>
        public enum NOFIFYINFO
        {
            HIGHLIGHT, TOOLTIP, DND, CHANNELCHANGED, FREQGAIN, QUALITY
        };

        /// <summary>
        /// Notification payload; filterpoint carries the index of the handle under the mouse and b
        /// the highlight state, while tooltip and activechan are not filled in by this class.
        /// </summary>
        public struct NotifyInfo
        {
            public NOFIFYINFO ni;
            public string tooltip;
            public int filterpoint;
            public int activechan;
            public bool b;
        }
        /// <summary>
        /// Single reusable notification record. The hover handler stores the handle index here, and
        /// the later drag handlers read ni.filterpoint to know which band to change, so this field
        /// is also the current edit target.
        /// </summary>
        NotifyInfo ni = new NotifyInfo();
        /// <summary>
        /// Callback signature for notifications; SendNotify ignores the returned value.
        /// </summary>
        public delegate Int32 BodeplotNotifier(NotifyInfo ni);
        /// <summary>
        /// Optional listener; SendNotify does nothing while it is null. Because NotifyInfo is a
        /// struct, the listener receives a copy of ni.
        /// </summary>
        public BodeplotNotifier BodeplotNotify;

        #region ## DLL Call
        /// <summary>
        /// Native helper that evaluates one channel's FIR response at the given number of points
        /// and fills four caller-allocated arrays, which CalculateFirFilter copies into logM,
        /// degPh, linM and radPh; a non-zero return is treated as success.
        /// </summary>
        [DllImport("TGXDSPUI", CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Ansi)]
        private static extern int GetFirPoints(
            long h,
            int chan,
            ref DSP.MFIRPARAMETER fir,
            int points,
            double[] log,
            double[] ph,
            double[] lin,
            double[] r);
        #endregion
        [DllImport("TGXDSPUI", CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Ansi)]
        private static extern int fnPtrCommand(
            Int64 h,
            CMD cmd,
            int c,
            int idx,
            ref DSP.MFIRPARAMETER ptr
            );

        /// <summary>
        /// Frequency for each plot column, built once in the constructor with the same length as
        /// the curves; the delay terms multiply it by a delay in seconds, so its entries are used
        /// as Hz.
        /// </summary>
        double[] freq;

        /// <summary>
        /// Bubbling routed event, exposed through the Parameter event and raised by the private
        /// RaiseEvent helper.
        /// </summary>
        public static RoutedEvent BodeplotEvent = EventManager.RegisterRoutedEvent("Bodeplot", RoutingStrategy.Bubble, typeof(System.Windows.RoutedEventHandler), typeof(Bodeplot));

        /// <summary>
        /// Cleared while this code itself changes the delay or temperature combo boxes, so their
        /// SelectionChanged handlers do not convert and rewrite delays in response to a
        /// programmatic selection.
        /// </summary>
        bool enable_events = true;

        /// <summary>
        /// Shows a delay unit in the combo box by selecting its text label; a unit without a label
        /// clears the selection.
        /// </summary>
        void selectEntry(DSP.DELAYUNIT ival)
        {
            switch (ival)
            {
                case DSP.DELAYUNIT.MS: this.delayunit.SelectedValue = "ms"; break;
                case DSP.DELAYUNIT.FEET: this.delayunit.SelectedValue = "ft"; break;
                case DSP.DELAYUNIT.INCH: this.delayunit.SelectedValue = "in"; break;
                case DSP.DELAYUNIT.MTR: this.delayunit.SelectedValue = "m"; break;
                case DSP.DELAYUNIT.CM: this.delayunit.SelectedValue = "cm"; break;
                case DSP.DELAYUNIT.US: this.delayunit.SelectedValue = "us"; break;
                case DSP.DELAYUNIT.SEC: this.delayunit.SelectedValue = "s"; break;
                default: this.delayunit.SelectedIndex = -1; break;
            }
        }

        /// <summary>
        /// Maps the selected combo text back to a delay unit. On an unknown label it returns false
        /// and leaves unit as the caller set it, so UpdateDelayParameter then keeps its MS default.
        /// </summary>
        bool convertEntryToDelayUnit(ref DSP.DELAYUNIT unit)
        {
            string s = delayunit.SelectedItem.ToString();
            switch (s)
            {
                case "ms": unit = DSP.DELAYUNIT.MS; return true;
                case "ft": unit = DSP.DELAYUNIT.FEET; return true;
                case "in": unit = DSP.DELAYUNIT.INCH; return true;
                case "m": unit = DSP.DELAYUNIT.MTR; return true;
                case "cm": unit = DSP.DELAYUNIT.CM; return true;
                case "us": unit = DSP.DELAYUNIT.US; return true;
                case "s": unit = DSP.DELAYUNIT.SEC; return true;
            }
            return false;
        }

        /// <summary>
        /// Shared coefficient state: its samplerate is passed to every Parameter call, and its
        /// nrofpoints sets the column-to-frequency mapping used by drags and handle placement.
        /// </summary>
        DSP.COEFF coeff = new DSP.COEFF();

        /// <summary>
        /// Response buffers, one set per output channel. The two-dimensional arrays hold one curve
        /// per band: 2 asymmetric, 10 master, 31 graphic, 10 channel, 5 array and 31 crossover
        /// slots, of which only 0 and 1 are filled. Each matching array ending in 0 holds that
        /// stage's running total. A PIXELS holds linear magnitude, dB magnitude, radian phase and
        /// degree phase per column; totals multiply the linear magnitudes and add the other three.
        /// </summary>
        DSP.PIXELS[,] asymmetriceqpixels = new DSP.PIXELS[DEVICE.NROFOUTCHAN, 2];
        DSP.PIXELS[] asymmetriceqpixels0 = new DSP.PIXELS[DEVICE.NROFOUTCHAN];
        DSP.PIXELS[,] mastereqpixels = new DSP.PIXELS[DEVICE.NROFOUTCHAN, 10];
        DSP.PIXELS[] mastereqpixels0 = new DSP.PIXELS[DEVICE.NROFOUTCHAN];
        DSP.PIXELS[,] graphiceqpixels = new DSP.PIXELS[DEVICE.NROFOUTCHAN, 31];
        DSP.PIXELS[] graphiceqpixels0 = new DSP.PIXELS[DEVICE.NROFOUTCHAN];
        DSP.PIXELS[,] speakereqpixels = new DSP.PIXELS[DEVICE.NROFOUTCHAN, 10];
        DSP.PIXELS[] speakereqpixels0 = new DSP.PIXELS[DEVICE.NROFOUTCHAN];
        DSP.PIXELS[,] arrayeqpixels = new DSP.PIXELS[DEVICE.NROFOUTCHAN, 5];
        DSP.PIXELS[] arrayeqpixels0 = new DSP.PIXELS[DEVICE.NROFOUTCHAN];
        DSP.PIXELS[,] xoverpixels = new DSP.PIXELS[DEVICE.NROFOUTCHAN, 31];
        DSP.PIXELS[] xoverpixels0 = new DSP.PIXELS[DEVICE.NROFOUTCHAN];
        /// <summary>
        /// Speaker response loaded from a file for each channel; it is applied on top of the chain
        /// only while showspeaker is set.
        /// </summary>
        DSP.PIXELS[] speakerpixels = new DSP.PIXELS[DEVICE.NROFOUTCHAN];
        /// <summary>
        /// firpixels holds the FIR filter's own response; firpixels0 is the end of the chain, input
        /// stage through FIR, and is what ShowResult and the sum curve draw.
        /// </summary>
        DSP.PIXELS[] firpixels = new DSP.PIXELS[DEVICE.NROFOUTCHAN];
        DSP.PIXELS[] firpixels0 = new DSP.PIXELS[DEVICE.NROFOUTCHAN];
        DSP.PIXELS sumpixel = new DSP.PIXELS(0);
        /// <summary>
        /// Handles in point-index order; the mouse and tooltip handlers read each ellipse's Tag as
        /// this index, so the Tags and this mapping have to agree.
        /// </summary>
        Ellipse[] filterpoints = new Ellipse[NROFFILTERPOINTS];
        /// <summary>
        /// One curve per output channel; index 0 comes from the XAML and the rest are created in
        /// the constructor.
        /// </summary>
        Polyline[] polyline = new Polyline[DEVICE.NROFOUTCHAN];

        /// <summary>
        /// Canvas position where the current drag started; each move is measured from here, not
        /// from the previous move.
        /// </summary>
        Point dragpoint;
        /// <summary>
        /// Only Y is used: the gain, quality or frequency the band had when the drag started, so
        /// each move sets an absolute value instead of adding up small steps.
        /// </summary>
        Point dragvalue;
        /// <summary>
        /// True while the pointer is directly over a handle; a drag can only begin while it is set.
        /// </summary>
        bool mouseoverfilterpoint;
        /// <summary>
        /// Tooltip content shared by every handle and refilled in e_ToolTipOpening each time one
        /// opens.
        /// </summary>
        InfoTip info = new InfoTip();

        // active channel
        int activechan;
        /// <summary>
        /// Channel whose curve is currently drawn thick and on top; -1 until
        /// BringFilterCurveToForeground has run once.
        /// </summary>
        int prevchan = -1;

        // global state
        DATATYPE format;
        /// <summary>
        /// Pixels per dB: bodeplot.Height / 25 for the small range and Height / 50 for the 50 dB
        /// range, reset by every magnitude pass of UpdatePolyLine0. For a height of 250 that is 10
        /// or 5 pixels per dB. The sum, single-band and drag code reuse whatever value was set
        /// last.
        /// </summary>
        double dbscaler;
        bool showmagnitude;
        bool show50db;

        /// <summary>
        /// Display flags: showresult draws the whole chain instead of the current stage, showsum
        /// adds the summed curve, showdelay adds delay phase terms during calculation, and
        /// showspeaker adds the loaded speaker response.
        /// </summary>
        bool showresult;
        bool showsum;
        bool showdelay;
        bool showspeaker;
        #endregion
        #region :::::::::: CONSTRUCTOR ::::::::::


        /// <summary>
        /// Fills the unit combo, wires up handles and curves, sizes every buffer to the canvas
        /// width and computes the per-column frequencies. globaldevicedata is still unset here, so
        /// each step that could reach it either checks for null or runs with events disabled.
        /// </summary>
        public Bodeplot()
        {

            this.InitializeComponent();

            // These labels must match the strings used by selectEntry and convertEntryToDelayUnit.
            this.delayunit.Items.Add("ms");
            this.delayunit.Items.Add("ft");
            this.delayunit.Items.Add("in");
            this.delayunit.Items.Add("m");
            this.delayunit.Items.Add("cm");
            this.delayunit.Items.Add("us");
            this.delayunit.Items.Add("s");

            // Handle eN is stored at index N - 1.
            filterpoints[0] = this.e1;
            filterpoints[10] = this.e11;
            filterpoints[20] = this.e21;
            filterpoints[30] = this.e31;

            filterpoints[1] = this.e2;
            filterpoints[11] = this.e12;
            filterpoints[21] = this.e22;
            filterpoints[2] = this.e3;
            filterpoints[12] = this.e13;
            filterpoints[22] = this.e23;
            filterpoints[3] = this.e4;
            filterpoints[13] = this.e14;
            filterpoints[23] = this.e24;
            filterpoints[4] = this.e5;
            filterpoints[14] = this.e15;
            filterpoints[24] = this.e25;
            filterpoints[5] = this.e6;
            filterpoints[15] = this.e16;
            filterpoints[25] = this.e26;
            filterpoints[6] = this.e7;
            filterpoints[16] = this.e17;
            filterpoints[26] = this.e27;
            filterpoints[7] = this.e8;
            filterpoints[17] = this.e18;
            filterpoints[27] = this.e28;
            filterpoints[8] = this.e9;
            filterpoints[18] = this.e19;
            filterpoints[28] = this.e29;
            filterpoints[9] = this.e10;
            filterpoints[19] = this.e20;
            filterpoints[29] = this.e30;


            // One transform object is shared by every curve, psingle, psum and every handle, so
            // the vertical offset that InitializePolyLines sets through psingle moves all of them
            // together.
            TranslateTransform t = new TranslateTransform(0, 0);
            this.polyline[0] = this.p01;
            this.p01.RenderTransform = t;
            // Every further output channel of the plug-in gets a curve of its own colour.
            for (int c = 1; c < polyline.Length; c++)
            {
                polyline[c] = new Polyline { StrokeThickness = 1, Stroke = new SolidColorBrush(ALSALIX.Main.GetChannelColor(c)), RenderTransform = t };
                this.bodeplot.Children.Add(polyline[c]);
            }

            psingle.RenderTransform = t;
            psum.RenderTransform = t;

            // Buffers and point lists are sized to the canvas width rounded to the nearest pixel.
            // InitializePolyLines must run before the handle loop below, which reads
            // polyline[0].Points.
            coeff.InitializeCoeff((int)(this.bodeplot.Width + 0.5));
            InitializePolyLines(this.bodeplot.Width, this.bodeplot.Height);

            int x;

            for (int i = 0; i < NROFFILTERPOINTS; i++)
            {
                this.filterpoints[i].RenderTransform = t;
                this.filterpoints[i].ToolTip = this.info;
                // Spreads the handles evenly over the columns. The multiplication runs before the
                // integer division, and for an integer width (int)(Width - 0.5) is one less than
                // the point count, so the last handle lands on the last column. With a width of
                // 601, handle 1 goes to column 20 and handle 30 to column 600.
                x = i * (int)(this.bodeplot.Width - 0.5) / (NROFFILTERPOINTS - 1);
                // The points were just created with Y = 0, so every handle starts on the zero
                // line, offset by 4 pixels on both axes.
                Canvas.SetTop(this.filterpoints[i], this.polyline[0].Points[x].Y - 4);
                Canvas.SetLeft(this.filterpoints[i], x - 4);
            }

            // With globaldevicedata still null, these setters only store the flags and set the
            // axis and grid modes.
            this.Show50db = true;
            this.ShowMagnitude = true;

            // Same length as the curves, so freq[i] lines up with column i.
            freq = new double[(int)(this.bodeplot.Width + 0.5)];
            for (int i = 0; i < freq.Length; i++)
            {
                freq[i] = DSP.FA.GetFreqForPoint(coeff.nrofpoints, i);
            }

            // Selecting entries raises SelectionChanged, and those handlers would read
            // globaldevicedata, which is still null, so events are switched off around both
            // selections.
            this.enable_events = false;
            tempunit.SelectedIndex = 0;

            selectEntry(DSP.DELAYUNIT.MS);
            this.enable_events = true;
        }


        #endregion
        #region :::::::::: GLOBALS ::::::::::

        #region ######## INITIALISATION ########
        /// <summary>
        /// Hides the curves of channels at or beyond nrofchannels; curves below that count are not
        /// touched, so one hidden earlier is not shown again here.
        /// </summary>
        public void setNrOfChannels()
        {
            for (int i = globaldevicedata.nrofchannels; i < polyline.Length; i++)
            {
                polyline[i].Visibility = Visibility.Hidden;
            }
        }
        #endregion
        #region ######## GetPixels ########
        /// <summary>
        /// Returns the live per-channel buffers behind the SPEAKER or FIRHEADER view, not a copy;
        /// any other format returns null.
        /// </summary>
        public DSP.PIXELS[] GetPixels()
        {

            if (this.Format == DATATYPE.SPEAKER) { return (speakerpixels); }
            if (this.Format == DATATYPE.FIRHEADER) { return (firpixels); }
            return (null);
        }

        #endregion
        #region ######## GetColor ########
        /// <summary>
        /// The cast needs a SolidColorBrush stroke; curves 1 and up get one in the constructor,
        /// while curve 0 takes its stroke from the XAML.
        /// </summary>
        public Color GetColor(int chan)
        {
            return (((SolidColorBrush)polyline[chan].Stroke).Color);
        }

        #endregion

        #region ######## InitializePolyLines ########
        /// <summary>
        /// Resizes every response buffer and every point list to the rounded width w, creating
        /// buffers on the first call and re-initialising them afterwards, then shifts the shared
        /// transform down by half of h. Point lists are grown or trimmed from the count polyline[0]
        /// had on entry, so all curves are expected to start with the same count.
        /// </summary>
        private void InitializePolyLines(double w, double h)
        {
            int width = (int)(w + 0.5);
            // Read once, before the loops change polyline[0], so every curve is resized from the
            // same starting count.
            int iFrom = this.polyline[0].Points.Count;

            // First pass: the input-stage buffers (asymmetric, master, graphic) for every curve
            // that exists.
            for (int j = 0; j < polyline.Length; j++)
            {
                if (polyline[j] != null)
                {
                    if (asymmetriceqpixels0[j] == null)
                    {
                        asymmetriceqpixels0[j] = new DSP.PIXELS(width);
                    }
                    else
                    {
                        asymmetriceqpixels0[j].InitializePixels(width);
                    }

                    for (int i = 0; i < 2; i++)
                    {
                        if (asymmetriceqpixels[j, i] == null)
                        {
                            asymmetriceqpixels[j, i] = new DSP.PIXELS(width);
                        }
                        else
                        {
                            asymmetriceqpixels[j, i].InitializePixels(width);
                        }
                    }

                    if (mastereqpixels0[j] == null)
                    {
                        mastereqpixels0[j] = new DSP.PIXELS(width);
                    }
                    else
                    {
                        mastereqpixels0[j].InitializePixels(width);
                    }

                    for (int i = 0; i < 10; i++)
                    {
                        if (mastereqpixels[j, i] == null)
                        {
                            mastereqpixels[j, i] = new DSP.PIXELS(width);
                        }
                        else
                        {
                            mastereqpixels[j, i].InitializePixels(width);
                        }
                    }

                    if (graphiceqpixels0[j] == null)
                    {
                        graphiceqpixels0[j] = new DSP.PIXELS(width);
                    }
                    else
                    {
                        graphiceqpixels0[j].InitializePixels(width);
                    }

                    for (int i = 0; i < 31; i++)
                    {
                        if (graphiceqpixels[j, i] == null)
                        {
                            graphiceqpixels[j, i] = new DSP.PIXELS(width);
                        }
                        else
                        {
                            graphiceqpixels[j, i].InitializePixels(width);
                        }
                    }
                }
            }


            // Second pass: the point lists and the remaining stage buffers.
            for (int j = 0; j < polyline.Length; j++)
            {
                if (polyline[j] != null)
                {
                    // Removal runs from the end downward so the indices still to be removed stay
                    // valid.
                    if (iFrom > width)
                    {
                        for (int i = iFrom - 1; i >= width; i--)
                        {
                            this.polyline[j].Points.RemoveAt(i);
                        }
                    }
                    else if (iFrom < width)
                    {
                        for (int i = iFrom; i < width; i++)
                        {
                            this.polyline[j].Points.Add(new Point());
                        }
                    }


                    if (arrayeqpixels0[j] == null)
                    {
                        arrayeqpixels0[j] = new DSP.PIXELS(width);
                    }
                    else
                    {
                        arrayeqpixels0[j].InitializePixels(width);
                    }

                    for (int i = 0; i < 5; i++)
                    {
                        if (arrayeqpixels[j, i] == null)
                        {
                            arrayeqpixels[j, i] = new DSP.PIXELS(width);
                        }
                        else
                        {
                            arrayeqpixels[j, i].InitializePixels(width);
                        }
                    }

                    if (speakereqpixels0[j] == null)
                    {
                        speakereqpixels0[j] = new DSP.PIXELS(width);
                    }
                    else
                    {
                        speakereqpixels0[j].InitializePixels(width);
                    }

                    for (int i = 0; i < 10; i++)
                    {
                        if (speakereqpixels[j, i] == null)
                        {
                            speakereqpixels[j, i] = new DSP.PIXELS(width);
                        }
                        else
                        {
                            speakereqpixels[j, i].InitializePixels(width);
                        }
                    }

                    if (xoverpixels0[j] == null)
                    {
                        xoverpixels0[j] = new DSP.PIXELS(width);
                    }
                    else
                    {
                        xoverpixels0[j].InitializePixels(width);
                    }

                    for (int i = 0; i < 31; i++)
                    {
                        if (xoverpixels[j, i] == null)
                        {
                            xoverpixels[j, i] = new DSP.PIXELS(width);
                        }
                        else
                        {
                            xoverpixels[j, i].InitializePixels(width);
                        }
                    }

                    // These three are always replaced rather than re-initialised, so a later
                    // resize drops any loaded speaker response and FIR curve. sumpixel is
                    // re-initialised once per existing channel, always to the same width.
                    speakerpixels[j] = new DSP.PIXELS(width);
                    firpixels0[j] = new DSP.PIXELS(width);
                    firpixels[j] = new DSP.PIXELS(width);
                    this.sumpixel.InitializePixels(width);
                }
            }

            // psingle and psum are resized by the same rule as the channel curves.
            if (iFrom > width)
            {
                for (int i = iFrom - 1; i >= width; i--)
                {
                    this.psingle.Points.RemoveAt(i);
                    this.psum.Points.RemoveAt(i);
                }
            }
            else if (iFrom < width)
            {
                for (int i = iFrom; i < width; i++)
                {
                    this.psingle.Points.Add(new Point());
                    this.psum.Points.Add(new Point());
                }
            }


            (this.psingle.RenderTransform as TranslateTransform).Y = h / 2d;
            (this.psum.RenderTransform as TranslateTransform).Y = h / 2d;
        }


        #endregion

        #region ######## PROPPERTIES ########

        /// <summary>
        /// Switches between magnitude and phase display. The axis and grid change to phase mode,
        /// and once device data exists every curve and the handles are redrawn; in phase mode
        /// UpdateFilterPoints hides all handles.
        /// </summary>
        public bool ShowMagnitude
        {
            get { return (this.showmagnitude); }
            set
            {
                this.showmagnitude = value;
                this.YAxis.Phase = !this.showmagnitude;
                this.grid.Phase = !this.showmagnitude;

                if (this.globaldevicedata != null)
                {
                    for (int j = 0; j < polyline.Length; j++)
                    {
                        this.UpdatePolyLine0(j);
                    }
                    this.UpdateFilterPoints(this.activechan);
                }
            }
        }

        /// <summary>
        /// True selects the 50 dB scale and false the 25 dB scale. The new dbscaler takes effect
        /// inside the UpdatePolyLine0 calls, and the axis gets SmallRange for the 25 dB case.
        /// </summary>
        public bool Show50db
        {
            get { return (this.show50db); }
            set
            {
                this.show50db = value;

                if (this.globaldevicedata != null)
                {
                    for (int j = 0; j < polyline.Length; j++)
                    {
                        this.UpdatePolyLine0(j);
                    }
                    this.UpdateFilterPoints(this.activechan);
                }
                this.YAxis.SmallRange = !this.show50db;
            }
        }

        /// <summary>
        /// Redraws only the first nrofchannels curves, since only those belong to the device.
        /// </summary>
        public bool ShowResult
        {
            get { return showresult; }
            set
            {
                showresult = value;
                if (this.globaldevicedata != null)
                {
                    for (int j = 0; j < globaldevicedata.nrofchannels; j++)
                    {
                        this.UpdatePolyLine0(j);
                    }
                    this.UpdateFilterPoints(this.activechan);
                }
            }
        }

        /// <summary>
        /// Turning the sum on computes it from the full chain of every unmuted channel and fades
        /// the channel curves to 30 % opacity so the sum stands out. Turning it off hides the sum
        /// and restores full opacity. While the flag is set, later UpdatePolyLine0 calls keep the
        /// sum current.
        /// </summary>
        public bool ShowSum
        {
            get { return showsum; }
            set
            {
                showsum = value;
                if (showsum == true)
                {
                    CalculateSum0(ref this.psum);
                    this.psum.Visibility = Visibility.Visible;
                    for (int j = 0; j < globaldevicedata.nrofchannels; j++)
                    {
                        if (polyline[j] != null)
                        {
                            this.polyline[j].Opacity = 0.3d;
                        }
                    }
                }
                else
                {
                    this.psum.Visibility = Visibility.Hidden;
                    for (int j = 0; j < globaldevicedata.nrofchannels; j++)
                    {
                        if (polyline[j] != null)
                        {
                            this.polyline[j].Opacity = 1;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The speaker response is only added when curves are drawn, so a redraw is enough.
        /// </summary>
        public bool ShowSpeaker
        {
            get { return showspeaker; }
            set
            {
                showspeaker = value;
                for (int j = 0; j < globaldevicedata.nrofchannels; j++)
                {
                    this.UpdatePolyLine0(j);
                }
                this.UpdateFilterPoints(this.activechan);
            }
        }

        /// <summary>
        /// Delay enters only as phase terms during calculation, so the chain is recomputed before
        /// redrawing. The MASTERDELAY branch of CalculateFilter00 works over every channel from the
        /// array EQ stage on, because the master delay is added there and the later stages build on
        /// it.
        /// </summary>
        public bool ShowDelay
        {
            get { return showdelay; }
            set
            {
                showdelay = value;
                for (int j = 0; j < globaldevicedata.nrofchannels; j++)
                {
                    if (polyline[j] != null)
                    {
                        this.CalculateFilter00(DATATYPE.MASTERDELAY, j);
                        this.UpdatePolyLine0(j);
                    }
                }
                this.UpdateFilterPoints(this.activechan);
            }
        }

        #endregion

        /// <summary>
        /// Sample rate held by the shared coefficient state, the same value passed to Parameter
        /// whenever a filter is edited.
        /// </summary>
        public double GetSampleRate()
        {
            return this.coeff.samplerate;
        }

        #region ######## CALCULATIONS ########

        /// <summary>
        /// Recomputes the curve of one band eq of channel c from its filter data in
        /// globaldevicedata. It only fills that band's buffer; CalculateFilter0 and
        /// CalculateFilter00 must follow before the stage totals and the displayed chain change.
        /// </summary>
        public void CalculateFilter(DATATYPE dt, int c, int eq)
        {
            if (polyline[c] == null) return;

            switch (dt)
            {
                case DATATYPE.MASTEREQ:
                    // Points 0-9 are the ten master bands; 10 and above address the asymmetric
                    // bands, two points per band.
                    if (eq < 10)
                    {
                        this.mastereqpixels[c, eq].CalculateFilter(ref this.coeff,
                          ref this.globaldevicedata.mastereqarray[c, eq].filter);
                    }
                    else
                    {
                        // Points 10 and 11 map to asymmetric band 0 and points 12 and 13 to band
                        // 1, so (eq - 10) / 2 gives the band whichever of its two handles moved.
                        int cc = (eq - 10) / 2;
                        // Each asymmetric band has four filter sections: CalculateFilter is called
                        // for filter1 and AddFilter for filter2 to filter4, so the band's buffer
                        // covers all four.
                        this.asymmetriceqpixels[c, cc].CalculateFilter(ref this.coeff,
                            ref this.globaldevicedata.asymmetriceqarray[c, cc].filter1);
                        this.asymmetriceqpixels[c, cc].AddFilter(ref this.coeff,
                            ref this.globaldevicedata.asymmetriceqarray[c, cc].filter2);
                        this.asymmetriceqpixels[c, cc].AddFilter(ref this.coeff,
                            ref this.globaldevicedata.asymmetriceqarray[c, cc].filter3);
                        this.asymmetriceqpixels[c, cc].AddFilter(ref this.coeff,
                            ref this.globaldevicedata.asymmetriceqarray[c, cc].filter4);
                    }
                    break;
                case DATATYPE.ASYMMETRICEQ:
                    this.asymmetriceqpixels[c, eq].CalculateFilter(ref this.coeff,
                        ref this.globaldevicedata.asymmetriceqarray[c, eq].filter1);
                    this.asymmetriceqpixels[c, eq].AddFilter(ref this.coeff,
                        ref this.globaldevicedata.asymmetriceqarray[c, eq].filter2);
                    this.asymmetriceqpixels[c, eq].AddFilter(ref this.coeff,
                        ref this.globaldevicedata.asymmetriceqarray[c, eq].filter3);
                    this.asymmetriceqpixels[c, eq].AddFilter(ref this.coeff,
                        ref this.globaldevicedata.asymmetriceqarray[c, eq].filter4);
                    break;
                // Delays have no per-band curve; CalculateFilter0 applies them as phase.
                case DATATYPE.MASTERDELAY:
                    break;
                case DATATYPE.OUTPUTDELAY:
                    break;
                case DATATYPE.LINEARRAYEQ:
                    this.arrayeqpixels[c, eq].CalculateFilter(ref this.coeff,
                      ref this.globaldevicedata.linearrayeqarray[c, eq].filter);
                    break;
                case DATATYPE.CHANNELEQ:
                    this.speakereqpixels[c, eq].CalculateFilter(ref this.coeff,
                      ref this.globaldevicedata.channeleqarray[c, eq].filter);
                    break;
                case DATATYPE.GRAPHICEQ:
                    this.graphiceqpixels[c, eq].CalculateFilter(ref this.coeff,
                      ref this.globaldevicedata.graphicseqarray[c, eq].filter);
                    break;
                case DATATYPE.MXOVER:
                    // Slot 0 (filter1, filter2, filter21, filter22) belongs to handle 0, the
                    // high-pass handle. Slot 1 (filter3, filter4, filter23, filter24) belongs to
                    // handle 1, the low-pass one. Any other eq value changes nothing.
                    switch (eq)
                    {
                        case 0:
                            this.xoverpixels[c, eq].CalculateFilter(ref this.coeff,
                              ref this.globaldevicedata.xoverarray[c].filter1);
                            this.xoverpixels[c, eq].AddFilter(ref this.coeff,
                              ref this.globaldevicedata.xoverarray[c].filter2);
                            this.xoverpixels[c, eq].AddFilter(ref this.coeff,
                              ref this.globaldevicedata.xoverarray[c].filter21);
                            this.xoverpixels[c, eq].AddFilter(ref this.coeff,
                              ref this.globaldevicedata.xoverarray[c].filter22);
                            break;
                        case 1:
                            this.xoverpixels[c, eq].CalculateFilter(ref this.coeff,
                              ref this.globaldevicedata.xoverarray[c].filter3);
                            this.xoverpixels[c, eq].AddFilter(ref this.coeff,
                              ref this.globaldevicedata.xoverarray[c].filter4);
                            this.xoverpixels[c, eq].AddFilter(ref this.coeff,
                              ref this.globaldevicedata.xoverarray[c].filter23);
                            this.xoverpixels[c, eq].AddFilter(ref this.coeff,
                              ref this.globaldevicedata.xoverarray[c].filter24);
                            break;
                    }
                    break;
                case DATATYPE.LINEARRAYDELAY:
                    break;
            }
        }

        /// <summary>
        /// Rebuilds the running total of one stage for channel c. The input stages start from unity
        /// and combine their own bands. Each later stage first copies in the previous stage's total
        /// through an Include*0 helper, then applies its own bands, trim, polarity and delay, so a
        /// stage is only correct once every stage before it is current.
        /// </summary>
        public void CalculateFilter0(DATATYPE dt, int c)
        {
            if (polyline[c] == null) return;

            switch (dt)
            {
                case DATATYPE.ASYMMETRICEQ:
                    for (int i = 0; i < asymmetriceqpixels0[c].logM.Count; i++)
                    {
                        // Start from unity: 0 dB, zero phase, linear gain 1.
                        this.asymmetriceqpixels0[c].logM[i] = this.asymmetriceqpixels0[c].radPh[i] = this.asymmetriceqpixels0[c].degPh[i] = 0.0;
                        this.asymmetriceqpixels0[c].linM[i] = 1;
                        for (int j = 0; j < 2; j++)
                        {
                            // Linear magnitudes multiply while dB values and phases add, which
                            // keeps linM and logM consistent: two bands of +6 dB give 12 dB in
                            // logM and about 1.995 × 1.995 ≈ 3.98 in linM.
                            this.asymmetriceqpixels0[c].linM[i] *= this.asymmetriceqpixels[c, j].linM[i];
                            this.asymmetriceqpixels0[c].radPh[i] += this.asymmetriceqpixels[c, j].radPh[i];
                            this.asymmetriceqpixels0[c].logM[i] += this.asymmetriceqpixels[c, j].logM[i];
                            this.asymmetriceqpixels0[c].degPh[i] += this.asymmetriceqpixels[c, j].degPh[i];
                        }
                    }
                    break;
                case DATATYPE.MASTERDELAY:
                    break;
                case DATATYPE.MASTEREQ:
                    for (int i = 0; i < mastereqpixels0[c].logM.Count; i++)
                    {
                        this.mastereqpixels0[c].logM[i] = this.mastereqpixels0[c].radPh[i] = this.mastereqpixels0[c].degPh[i] = 0.0;
                        this.mastereqpixels0[c].linM[i] = 1;
                        for (int j = 0; j < 10; j++)
                        {
                            this.mastereqpixels0[c].linM[i] *= this.mastereqpixels[c, j].linM[i];
                            this.mastereqpixels0[c].radPh[i] += this.mastereqpixels[c, j].radPh[i];
                            this.mastereqpixels0[c].logM[i] += this.mastereqpixels[c, j].logM[i];
                            this.mastereqpixels0[c].degPh[i] += this.mastereqpixels[c, j].degPh[i];
                        }
                    }
                    break;
                case DATATYPE.GRAPHICEQ:
                    for (int i = 0; i < graphiceqpixels0[c].logM.Count; i++)
                    {
                        this.graphiceqpixels0[c].logM[i] = this.graphiceqpixels0[c].radPh[i] = this.graphiceqpixels0[c].degPh[i] = 0.0;
                        this.graphiceqpixels0[c].linM[i] = 1;
                        for (int j = 0; j < 31; j++)
                        {
                            this.graphiceqpixels0[c].linM[i] *= this.graphiceqpixels[c, j].linM[i];
                            this.graphiceqpixels0[c].radPh[i] += this.graphiceqpixels[c, j].radPh[i];
                            this.graphiceqpixels0[c].logM[i] += this.graphiceqpixels[c, j].logM[i];
                            this.graphiceqpixels0[c].degPh[i] += this.graphiceqpixels[c, j].degPh[i];
                        }
                    }
                    break;
                case DATATYPE.LINEARRAYEQ:
                    // Seeds the array EQ total with the master, graphic and asymmetric totals plus
                    // the master delay.
                    IncludeInputValues0(ref arrayeqpixels0[c], c);
                    for (int i = 0; i < arrayeqpixels0[c].logM.Count; i++)
                    {
                        for (int j = 0; j < 5; j++)
                        {
                            arrayeqpixels0[c].linM[i] *= arrayeqpixels[c, j].linM[i];
                            arrayeqpixels0[c].radPh[i] += arrayeqpixels[c, j].radPh[i];
                            arrayeqpixels0[c].logM[i] += arrayeqpixels[c, j].logM[i];
                            arrayeqpixels0[c].degPh[i] += arrayeqpixels[c, j].degPh[i];
                        }

                        // Einfluss des Amp-Levels
                        arrayeqpixels0[c].linM[i] *= Math.Pow(10.0, (double)(globaldevicedata.arraytrim[c] / 20.0f));
                        // The trim enters both forms: 6 dB adds 6 to logM and multiplies linM by
                        // 10^(6/20) ≈ 1.995.
                        arrayeqpixels0[c].logM[i] += globaldevicedata.arraytrim[c];
                    }
                    // Phase invertieren
                    if (globaldevicedata.arraypolarity[c] == 1)
                    {
                        // Polarity inversion shifts every column by half a cycle and leaves the
                        // magnitude unchanged.
                        for (int i = 0; i < arrayeqpixels0[c].logM.Count; i++)
                        {
                            arrayeqpixels0[c].degPh[i] -= 180;
                            arrayeqpixels0[c].radPh[i] -= Math.PI;
                        }
                    }

                    // Delay terms only appear while ShowDelay is on and this delay is not
                    // bypassed; otherwise no phase term is added for it.
                    if (showdelay == true && !globaldevicedata.linearraydelay[c].bypass)
                    {
                        // DelayInSec turns the stored value and unit into seconds, with delaytemp
                        // as its temperature argument.
                        float del = DSP.Delay.DelayInSec(
                          globaldevicedata.linearraydelay[c].delayvalue,
                          globaldevicedata.linearraydelay[c].unit,
                          globaldevicedata.delaytemp);
                        for (int i = 0; i < arrayeqpixels0[c].linM.Count; i++)
                        {
                            // The lag grows with frequency and is reduced modulo one cycle: with
                            // del = 1.25 ms at 1 kHz the lag is 450°, so 90° (π/2 rad) is
                            // subtracted.
                            arrayeqpixels0[c].radPh[i] -= (this.freq[i] * 2.0 * Math.PI * del) % (2.0 * Math.PI);
                            arrayeqpixels0[c].degPh[i] -= (this.freq[i] * 360.0 * del) % 360.0;
                        }
                    }
                    break;
                case DATATYPE.CHANNELEQ:
                    // Channel EQ starts from the array EQ total and then applies its ten bands.
                    IncludeArrayEq0(ref speakereqpixels0[c], c);
                    for (int i = 0; i < speakereqpixels0[c].logM.Count; i++)
                    {
                        for (int j = 0; j < 10; j++)
                        {
                            speakereqpixels0[c].linM[i] *= speakereqpixels[c, j].linM[i];
                            speakereqpixels0[c].radPh[i] += speakereqpixels[c, j].radPh[i];
                            speakereqpixels0[c].logM[i] += speakereqpixels[c, j].logM[i];
                            speakereqpixels0[c].degPh[i] += speakereqpixels[c, j].degPh[i];
                        }
                    }
                    break;
                case DATATYPE.MXOVER:
                    // The crossover starts from the channel EQ total and applies only slots 0 and
                    // 1, followed by the crossover's own trim, inversion and delay.
                    IncludeSpeakerEq0(ref xoverpixels0[c], c);
                    for (int i = 0; i < xoverpixels0[c].logM.Count; i++)
                    {
                        for (int j = 0; j < 2; j++)
                        {
                            xoverpixels0[c].linM[i] *= xoverpixels[c, j].linM[i];
                            xoverpixels0[c].radPh[i] += xoverpixels[c, j].radPh[i];
                            xoverpixels0[c].logM[i] += xoverpixels[c, j].logM[i];
                            xoverpixels0[c].degPh[i] += xoverpixels[c, j].degPh[i];
                        }
                        // Einfluss des Amp-Levels
                        xoverpixels0[c].linM[i] *= Math.Pow(10.0, (double)(globaldevicedata.xoverarray[c].xoverex.trim / 20.0f));
                        // Same trim handling as the array stage, using the crossover's trim.
                        xoverpixels0[c].logM[i] += globaldevicedata.xoverarray[c].xoverex.trim;
                    }
                    // Phase invertieren
                    if (globaldevicedata.xoverarray[c].xoverex.inv == 1)
                    {
                        for (int i = 0; i < xoverpixels0[c].logM.Count; i++)
                        {
                            xoverpixels0[c].degPh[i] -= 180;
                            xoverpixels0[c].radPh[i] -= Math.PI;
                        }
                    }

                    // Same modulo-one-cycle lag as the array delay, taken from the crossover's own
                    // delay setting.
                    if (showdelay == true && !globaldevicedata.xoverarray[c].xoverex.delay.bypass)
                    {
                        float del = DSP.Delay.DelayInSec(
                          globaldevicedata.xoverarray[c].xoverex.delay.delayvalue,
                          globaldevicedata.xoverarray[c].xoverex.delay.unit,
                          globaldevicedata.delaytemp);
                        for (int i = 0; i < xoverpixels0[c].linM.Count; i++)
                        {
                            xoverpixels0[c].radPh[i] -= (this.freq[i] * 2.0 * Math.PI * del) % (2.0 * Math.PI);
                            xoverpixels0[c].degPh[i] -= (this.freq[i] * 360.0 * del) % 360.0;
                        }
                    }
                    break;
                case DATATYPE.FIRHEADER:
                    // Final stage: the crossover total times the FIR response that
                    // CalculateFirFilter keeps in firpixels. The result in firpixels0 is the whole
                    // chain.
                    IncludeXOver0(ref firpixels0[c], c);
                    for (int i = 0; i < firpixels0[c].logM.Count; i++)
                    {
                        firpixels0[c].linM[i] *= firpixels[c].linM[i];
                        firpixels0[c].radPh[i] += firpixels[c].radPh[i];
                        firpixels0[c].logM[i] += firpixels[c].logM[i];
                        firpixels0[c].degPh[i] += firpixels[c].degPh[i];
                    }
                    break;
                case DATATYPE.LINEARRAYDELAY:
                    break;
                case DATATYPE.MDYNAMICS:
                    break;
                case DATATYPE.SPEAKER:
                    break;
            }
        }

        /// <summary>
        /// Propagates a change in stage dt downstream in chain order, so that later totals are
        /// rebuilt from current inputs. Callers run CalculateFilter0 for dt itself first. Branches
        /// that name only c recompute that channel, while the input-stage and master delay branches
        /// recompute every channel below nrofchannels.
        /// </summary>
        public void CalculateFilter00(DATATYPE dt, int c)
        {
            if (polyline[c] == null) return;

            switch (dt)
            {
                // A change to any input stage affects every later stage. The asymmetric total is
                // rebuilt here too, because MASTEREQ edits of points 10-13 change asymmetric
                // bands, while CalculateFilter0(MASTEREQ) only rebuilds the master total.
                case DATATYPE.MASTEREQ:
                case DATATYPE.GRAPHICEQ:
                case DATATYPE.ASYMMETRICEQ:
                    for (int i = 0; i < globaldevicedata.nrofchannels; i++)
                    {
                        if (polyline[i] != null)
                        {
                            this.CalculateFilter0(DATATYPE.ASYMMETRICEQ, i);
                            this.CalculateFilter0(DATATYPE.LINEARRAYEQ, i);
                            this.CalculateFilter0(DATATYPE.CHANNELEQ, i);
                            this.CalculateFilter0(DATATYPE.MXOVER, i);
                            this.CalculateFilter0(DATATYPE.FIRHEADER, i);
                        }
                    }
                    break;
                // The master delay is applied inside the array stage, so recomputation starts
                // there.
                case DATATYPE.MASTERDELAY:
                    for (int i = 0; i < globaldevicedata.nrofchannels; i++)
                    {
                        if (polyline[i] != null)
                        {
                            this.CalculateFilter0(DATATYPE.LINEARRAYEQ, i);
                            this.CalculateFilter0(DATATYPE.CHANNELEQ, i);
                            this.CalculateFilter0(DATATYPE.MXOVER, i);
                            this.CalculateFilter0(DATATYPE.FIRHEADER, i);
                        }
                    }
                    break;
                // The caller has already rebuilt the array stage itself; only the later stages
                // follow.
                case DATATYPE.LINEARRAYEQ:
                    if (polyline[c] == null) return;
                    this.CalculateFilter0(DATATYPE.CHANNELEQ, c);
                    if (polyline[c] == null) return;
                    this.CalculateFilter0(DATATYPE.MXOVER, c);
                    if (polyline[c] == null) return;
                    this.CalculateFilter0(DATATYPE.FIRHEADER, c);
                    break;
                // The array delay is applied inside the array stage, so that stage is rebuilt
                // first.
                case DATATYPE.LINEARRAYDELAY:
                    if (polyline[c] == null) return;
                    this.CalculateFilter0(DATATYPE.LINEARRAYEQ, c);
                    if (polyline[c] == null) return;
                    this.CalculateFilter0(DATATYPE.CHANNELEQ, c);
                    if (polyline[c] == null) return;
                    this.CalculateFilter0(DATATYPE.MXOVER, c);
                    if (polyline[c] == null) return;
                    this.CalculateFilter0(DATATYPE.FIRHEADER, c);
                    break;
                case DATATYPE.CHANNELEQ:
                    if (polyline[c] == null) return;
                    this.CalculateFilter0(DATATYPE.MXOVER, c);
                    if (polyline[c] == null) return;
                    this.CalculateFilter0(DATATYPE.FIRHEADER, c);
                    break;
                // Recomputes from the channel EQ stage on, which includes the crossover stage
                // where xoverex.delay is applied.
                case DATATYPE.OUTPUTDELAY:
                    if (polyline[c] == null) return;
                    this.CalculateFilter0(DATATYPE.CHANNELEQ, c);
                    if (polyline[c] == null) return;
                    this.CalculateFilter0(DATATYPE.MXOVER, c);
                    if (polyline[c] == null) return;
                    this.CalculateFilter0(DATATYPE.FIRHEADER, c);
                    break;
                case DATATYPE.MXOVER:
                    if (polyline[c] == null) return;
                    this.CalculateFilter0(DATATYPE.FIRHEADER, c);
                    break;
                // These formats leave the chain untouched.
                case DATATYPE.MDYNAMICS:
                    break;
                case DATATYPE.FIRHEADER:
                    break;
                case DATATYPE.FIRDATA:
                    break;
                case DATATYPE.MREQUEST:
                    break;
                case DATATYPE.MROUTING:
                    break;
                case DATATYPE.GRAPHICEQ_QUAL:
                    break;
                case DATATYPE.GRAPHICEQ_TYPE:
                    break;
                case DATATYPE.GRAPHICEQ_BYPASS:
                    break;
                case DATATYPE.GRAPHICEQ_GAIN:
                    break;
                case DATATYPE.SPEAKER:
                    break;
            }
        }

        /// <summary>
        /// Draws the coherent sum of all unmuted channels into p. Each channel's full chain, plus
        /// the speaker response when enabled, becomes a complex value, and the values are added, so
        /// phase differences matter. Two channels at linear gain 1 and equal phase give re = 2 and
        /// 10·log10(4) ≈ 6.02 dB; at opposite phase they cancel to 0 and the log gives negative
        /// infinity.
        /// </summary>
        private void CalculateSum0(ref Polyline p)
        {
            for (int i = 0; i < sumpixel.linM.Count; i++)
            {
                this.sumpixel.linM[i] = 1;
                this.sumpixel.radPh[i] = 0;
            }

            for (int i = 0; i < sumpixel.linM.Count; i++)
            {
                Point point = p.Points[i];
                double re = 0, im = 0;
                double ph, dim;
                // Curves beyond nrofchannels and channels whose mute value is non-zero do not
                // contribute.
                for (int j = 0; j < globaldevicedata.nrofchannels; j++)
                {
                    if (polyline[j] != null && globaldevicedata.mute[j] == 0)
                    {
                        ph = firpixels0[j].radPh[i];
                        dim = firpixels0[j].linM[i];
                        if (showspeaker == true)
                        {
                            // The speaker response is scaled by the speaker count and by the
                            // Grille factor: two speakers double the amplitude, which adds about
                            // 6.02 dB.
                            dim *= speakerpixels[j].linM[i] * globaldevicedata.nrofspk[j] * globaldevicedata.Grille[j];
                            ph += speakerpixels[j].radPh[i];
                        }
                        re += Math.Cos(ph) * dim;
                        im += Math.Sin(ph) * dim;
                    }
                }
                point.X = i;
                if (showmagnitude == true)
                {
                    // 10·log10 of the squared magnitude equals 20·log10 of the magnitude,
                    // converted to pixels with the current dbscaler.
                    point.Y = dbscaler * 10.0 * Math.Log10(re * re + im * im);
                }
                else
                {
                    // Phase view: the Atan2 angle in radians is converted to degrees and scaled by
                    // 230/360, so ±180° maps to ±115 pixels, the same mapping the channel curves
                    // use.
                    point.Y = 230.0 / 360.0 * Math.Atan2(im, re) * 360.0 / (2.0 * Math.PI);
                }
                p.Points[i] = point;
            }
        }

        /// <summary>
        /// Refreshes firpixels for one channel. Bypass writes unity into the first w columns.
        /// Otherwise the native helper is asked for w points, but only when a device handle exists,
        /// and its arrays are copied in only on a non-zero return. A zero return, a zero handle or
        /// an exception leaves the previous curve in place, and the chain is not recombined here.
        /// </summary>
        public void CalculateFirFilter(int w, int chan, bool bypass)
        {
            if (polyline[chan] == null) return;


            if (bypass == true)
            {
                for (int i = 0; i < w; i++)
                {
                    this.firpixels[chan].linM[i] = 1.0d;
                    this.firpixels[chan].radPh[i] = 0.0d;
                    this.firpixels[chan].logM[i] = 0.0d;
                    this.firpixels[chan].degPh[i] = 0.0d;
                }
            }
            else
            {
                if (globaldevicedata.hdev != 0)
                {

                    double[] d0l = new double[w];
                    double[] d0p = new double[w];
                    double[] d0lin = new double[w];
                    double[] d0r = new double[w];


                    for (int j = 0; j < w; j++)
                    {
                        d0lin[j] = 1;
                    }

                    try
                    {
                        Marshal.SizeOf(globaldevicedata.firparameter[chan]);
                        if (GetFirPoints(
                          globaldevicedata.hdev,
                          chan,
                          ref globaldevicedata.firparameter[chan],
                          w, d0l, d0p, d0lin, d0r) != 0)
                        {
                            for (int i = 0; i < w; i++)
                            {
                                firpixels[chan].linM[i] = d0lin[i];
                                firpixels[chan].radPh[i] = d0r[i];
                                firpixels[chan].logM[i] = d0l[i];
                                firpixels[chan].degPh[i] = d0p[i];
                            }
                        }
                    }
                    catch (Exception)
                    {
                    }

                    d0lin = null;
                    d0r = null;
                    d0l = null;
                    d0p = null;

                }
            }
        }

        /// <summary>
        /// Loads a speaker response file into speakerpixels for one channel and redraws that curve.
        /// The file is looked for first in a Temp folder under the program's folder, then in the
        /// program folder itself. Returns 0 when the channel has no curve or any step throws, and 1
        /// otherwise, including when neither path exists, in which case nothing changes.
        /// </summary>
        public int LoadSpeakerFile(int chan, string file)
        {
            if (polyline[chan] == null) return 0;
            try
            {
                // MainModule.FileName is the running executable's path, so files are found
                // relative to the program rather than the current directory.
                string a = System.IO.Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName);
                string s = a + "\\\\Temp\\\\" + file;
                FileInfo f = new FileInfo(s);
                if (!f.Exists) { s = a + "\\\\" + file; f = new FileInfo(s); }
                if (f.Exists)
                {


                    // The whole file is read into memory before anything is parsed.
                    FileStream mytglstream = f.OpenRead();
                    byte[] fullbytearray = new byte[f.Length];
                    mytglstream.Read(fullbytearray, 0, fullbytearray.Length);
                    mytglstream.Close();

                    // Each byte is XORed with a running value, updated as (code × m + n) & 0xFF
                    // from a start of 107, and the text is only parsed after this pass.
                    int code;
                    byte m = Convert.ToByte('M');
                    byte n = Convert.ToByte('A');
                    code = 107;
                    for (int i = 0; i < fullbytearray.Length; i++)
                    {
                        code = (((code * m) + n) & 0xFF);
                        fullbytearray[i] = (byte)(fullbytearray[i] ^ Convert.ToByte(code));
                    }

                    Encoding enc = Encoding.ASCII;
                    string[] lines;
                    // Lines are split on '\n' only, so a line may still end in '\r'. Header lines
                    // also split on '\r', which strips it from them.
                    lines = enc.GetString(fullbytearray).Split('\n');
                    char[] spliton = { ' ' };
                    string[] linedata;
                    int k = 0;

                    foreach (string l in lines)
                    {
                        // Lines without a colon are data rows. Only rows with exactly four
                        // space-separated fields are used: the second as frequency, the third as
                        // level minus 100 dB and the fourth as phase in degrees. The first field
                        // is not read, and rows with any other field count are skipped.
                        if (l.Contains(":") == false)
                        {
                            linedata = l.Split(spliton, StringSplitOptions.RemoveEmptyEntries);

                            if (linedata.Length == 4)
                            {
                                double fval = Convert.ToDouble(linedata[1], CultureInfo.InvariantCulture);
                                // A stored level of 100 becomes 0 dB, and 94 becomes -6 dB.
                                double d = Convert.ToDouble(linedata[2], CultureInfo.InvariantCulture) - 100;
                                double ang = Convert.ToDouble(linedata[3], CultureInfo.InvariantCulture);

                                int width = (int)this.bodeplot.Width;

                                // Column of this row's frequency on the plot.
                                int x = DSP.FA.GetPointForFreq(width, fval);  // x abhängig von Frequenz
                                double loggrille = Math.Log10(globaldevicedata.nrofspk[chan]);

                                // Grille factor, used as an extra amplitude multiplier on the
                                // speaker curve. It is recomputed on every data row from the
                                // header values read so far, so header lines must come before the
                                // data to count. With the cleared values 1 and 0 it is 1; with 2
                                // and 0.5 it is 2.5 / 1.5 ≈ 1.67.
                                globaldevicedata.Grille[chan] = (globaldevicedata.GrilleToMicrophone[chan] + globaldevicedata.AcousticCenterToGrille[chan]) / (1.0 + globaldevicedata.AcousticCenterToGrille[chan]);
                                double loggrille2 = Math.Log10(globaldevicedata.Grille[chan]);

                                // Step fill: the columns from k up to this row's column get this
                                // row's values, and k carries over between rows, so the gap before
                                // each row takes that row's value. Rows at columns 10 and 15 fill
                                // 0-10, then 10-15, with column 10 overwritten by the second row.
                                // Columns after the last row keep their earlier values.
                                for (; k < x; k++)
                                {
                                    // Linear gain is 10^(d/20): d = -6 gives about 0.501.
                                    speakerpixels[chan].linM[k] = Math.Pow(10, d / 20.0);
                                    speakerpixels[chan].radPh[k] = 2.0 * Math.PI * ang / 360;
                                    speakerpixels[chan].logM[k] = d;
                                    speakerpixels[chan].degPh[k] = ang;
                                }
                                speakerpixels[chan].linM[x] = Math.Pow(10, d / 20.0);
                                speakerpixels[chan].radPh[x] = 2.0 * Math.PI * ang / 360;
                                speakerpixels[chan].logM[x] = d;
                                speakerpixels[chan].degPh[x] = ang;
                            }
                        }
                        else
                        {
                            char[] cc = { ':', '\r', '\n' };
                            string[] linedata0 = l.Split(cc, StringSplitOptions.RemoveEmptyEntries);

                            // Only these three header keys are recognised, and other header lines
                            // are ignored. A key with nothing after its colon leaves linedata0
                            // with a single entry, and reading linedata0[1] then ends the load
                            // through the outer catch with 0.
                            if (linedata0[0] == "Model")
                            {
                                globaldevicedata.model[chan] = linedata0[1];
                            }
                            else
                                if (linedata0[0] == "grille to microphone[m]")
                                {
                                    globaldevicedata.GrilleToMicrophone[chan] = Convert.ToDouble(linedata0[1], CultureInfo.InvariantCulture);
                                }
                                else
                                {
                                    if (linedata0[0] == "acoustic center to grille[m]")
                                    {
                                        try
                                        {
                                            // An unparsable value here falls back to 0 instead of
                                            // ending the whole load.
                                            globaldevicedata.AcousticCenterToGrille[chan] = Convert.ToDouble(linedata0[1], CultureInfo.InvariantCulture);
                                        }
                                        catch(FormatException)
                                        {
                                            globaldevicedata.AcousticCenterToGrille[chan] = 0;
                                        }
                                    }
                                }
                        }
                    }
                    // Records the file name and the speaker count as one comma-separated string.
                    globaldevicedata.speaker[chan] = file + "," + globaldevicedata.nrofspk[chan].ToString();
                    this.UpdatePolyLine0(chan);
                }
            }
            catch (Exception)
            {
                return (0);
            }
            return 1;
        }

        /// <summary>
        /// Resets the speaker response to unity and the speaker geometry to neutral values, so the
        /// Grille factor and speaker count no longer change the level, then redraws the channel.
        /// Returns 1 even when the channel has no curve.
        /// </summary>
        public int ClearSpeaker(int chan)
        {
            if (polyline[chan] == null) return 1;
            for (int i = 0; i < speakerpixels[chan].linM.Count; i++)
            {
                this.speakerpixels[chan].linM[i] = 1.0d;
                this.speakerpixels[chan].logM[i] = 0.0d;
                this.speakerpixels[chan].degPh[i] = 0.0d;
                this.speakerpixels[chan].radPh[i] = 0.0d;
            }
            globaldevicedata.GrilleToMicrophone[chan] = 1.0;
            globaldevicedata.AcousticCenterToGrille[chan] = 0.0;
            globaldevicedata.Grille[chan] = 1.0;
            globaldevicedata.nrofspk[chan] = 1;
            this.UpdatePolyLine0(chan);
            return 1;
        }
        /// <summary>
        /// Sets pixels to the combined master, graphic and asymmetric totals of channel c, then
        /// subtracts the master delay phase when delays are shown. This is the starting point of
        /// the array EQ stage, so those three totals must be current.
        /// </summary>
        private void IncludeInputValues0(ref DSP.PIXELS pixels, int c)
        {
            if (polyline[c] == null) return;
            // Computed before the loop but only used when the delay branch below runs.
            float delay = DSP.Delay.DelayInSec(
              globaldevicedata.masterdelay[c].delayvalue,
              globaldevicedata.masterdelay[c].unit,
              globaldevicedata.delaytemp);

            for (int i = 0; i < pixels.linM.Count; i++)
            {
                // linM, logM, radPh and degPh are reset here, so each recalculation starts from
                // the input-stage values.
                pixels.linM[i] = 1.0;
                pixels.logM[i] = 0;
                pixels.radPh[i] = 0;
                pixels.degPh[i] = 0;

                pixels.linM[i] *= this.mastereqpixels0[c].linM[i] * this.graphiceqpixels0[c].linM[i] * this.asymmetriceqpixels0[c].linM[i];
                pixels.logM[i] += this.mastereqpixels0[c].logM[i] + this.graphiceqpixels0[c].logM[i] + this.asymmetriceqpixels0[c].logM[i];
                pixels.radPh[i] += this.mastereqpixels0[c].radPh[i] + this.graphiceqpixels0[c].radPh[i] + this.asymmetriceqpixels0[c].radPh[i];
                pixels.degPh[i] += this.mastereqpixels0[c].degPh[i] + this.graphiceqpixels0[c].degPh[i] + this.asymmetriceqpixels0[c].degPh[i];
            }
            if (showdelay == true && !globaldevicedata.masterdelay[c].bypass)
            {
                for (int i = 0; i < pixels.linM.Count; i++)
                {
                    pixels.degPh[i] -= (this.freq[i] * 360.0 * delay) % 360.0;
                    pixels.radPh[i] -= (this.freq[i] * 2.0 * Math.PI * delay) % (2.0 * Math.PI);
                }
            }
        }
        /// <summary>
        /// Copies the array EQ total into pixels as the start of the channel EQ stage.
        /// </summary>
        private void IncludeArrayEq0(ref DSP.PIXELS pixels, int c)
        {
            if (polyline[c] == null) return;
            for (int i = 0; i < pixels.linM.Count; i++)
            {
                pixels.linM[i] = 1.0;
                pixels.radPh[i] = 0;
                pixels.degPh[i] = 0;
                pixels.logM[i] = 0;
                pixels.linM[i] *= this.arrayeqpixels0[c].linM[i];
                pixels.logM[i] += this.arrayeqpixels0[c].logM[i];
                pixels.radPh[i] += this.arrayeqpixels0[c].radPh[i];
                pixels.degPh[i] += this.arrayeqpixels0[c].degPh[i];
            }
        }

        /// <summary>
        /// Copies the channel EQ total into pixels as the start of the crossover stage.
        /// </summary>
        private void IncludeSpeakerEq0(ref DSP.PIXELS pixels, int c)
        {
            if (polyline[c] == null) return;
            for (int i = 0; i < pixels.linM.Count; i++)
            {
                pixels.linM[i] = 1.0;
                pixels.radPh[i] = 0;
                pixels.degPh[i] = 0;
                pixels.logM[i] = 0;
                pixels.linM[i] *= this.speakereqpixels0[c].linM[i];
                pixels.logM[i] += this.speakereqpixels0[c].logM[i];
                pixels.radPh[i] += this.speakereqpixels0[c].radPh[i];
                pixels.degPh[i] += this.speakereqpixels0[c].degPh[i];
            }
        }

        /// <summary>
        /// Copies the crossover total into pixels as the start of the FIR stage.
        /// </summary>
        private void IncludeXOver0(ref DSP.PIXELS pixels, int c)
        {
            if (polyline[c] == null) return;
            for (int i = 0; i < pixels.linM.Count; i++)
            {
                pixels.linM[i] = 1.0;
                pixels.radPh[i] = 0;
                pixels.degPh[i] = 0;
                pixels.logM[i] = 0;
                pixels.linM[i] *= this.xoverpixels0[c].linM[i];
                pixels.logM[i] += this.xoverpixels0[c].logM[i];
                pixels.radPh[i] += this.xoverpixels0[c].radPh[i];
                pixels.degPh[i] += this.xoverpixels0[c].degPh[i];
            }
        }
        #endregion
        #region ######## UI INPUT ########

        /// <summary>
        /// Shows or hides handle i and places it on the active channel's curve at frequency f. In
        /// the FIR view, header.type 0 hides handle 0, type 1 hides handle 1, and any other type
        /// shows both. A negative column from GetPointForFreq2 leaves the handle where it was.
        /// </summary>
        private void MoveFilterPoint(int i, bool bypass, float f)
        {
            if (bypass == true)
            {
                this.filterpoints[i].Visibility = Visibility.Hidden;
            }
            else
            {
                if (format == DATATYPE.FIRHEADER)
                {
                    if (i == 0 && this.globaldevicedata.firparameter[this.activechan].header.type == 0)
                    {
                        this.filterpoints[i].Visibility = Visibility.Hidden;
                    }
                    else if (i == 1 && this.globaldevicedata.firparameter[this.activechan].header.type == 1)
                    {
                        this.filterpoints[i].Visibility = Visibility.Hidden;
                    }
                    else
                    {
                        this.filterpoints[i].Visibility = Visibility.Visible;
                    }
                }
                else
                {
                    this.filterpoints[i].Visibility = Visibility.Visible;
                }

                // Rounded to the nearest column: 12.5 becomes 13.
                int x = (int)(DSP.FA.GetPointForFreq2(this.coeff.nrofpoints, f) + 0.5);
                if (x >= 0)
                {
                    double y;
                    Point p = this.polyline[this.activechan].Points[x];
                    y = p.Y;
                    // A curve's Y can be negative infinity where the linear gain is zero; the
                    // handle is then placed at -1000 instead.
                    if (this.polyline[this.activechan].Points[x].Y == Double.NegativeInfinity)
                    {
                        y = -1000;
                    }
                    Canvas.SetTop(this.filterpoints[i], y - 4);
                    Canvas.SetLeft(this.filterpoints[i], x - 4);
                }
            }
        }

        /// <summary>
        /// In the editing views a channel's curve is visible only when the channel exists and its
        /// mute value is not 1. The speaker view always shows it, and the delay and dynamics views
        /// leave visibility as it is.
        /// </summary>
        private void ReflectMuteOnPolyline(int c)
        {
            switch (format)
            {
                case DATATYPE.MASTEREQ:
                case DATATYPE.CHANNELEQ:
                case DATATYPE.LINEARRAYEQ:
                case DATATYPE.GRAPHICEQ:
                case DATATYPE.MXOVER:
                case DATATYPE.FIRHEADER:
                    if (c < globaldevicedata.nrofchannels && this.globaldevicedata.mute[c] != 1)
                    {
                        polyline[c].Visibility = Visibility.Visible;
                    }
                    else
                    {
                        polyline[c].Visibility = Visibility.Hidden;
                    }
                    break;
                case DATATYPE.SPEAKER:
                    polyline[c].Visibility = Visibility.Visible;
                    break;
                case DATATYPE.LINEARRAYDELAY:
                case DATATYPE.MASTERDELAY:
                case DATATYPE.OUTPUTDELAY:
                case DATATYPE.MDYNAMICS:
                    break;
            }
        }

        /// <summary>
        /// Refreshes curve visibility for channel c and, when c is the active channel, moves and
        /// shows the handles that belong to the current Format. In phase view every handle is
        /// hidden. MASTEREQ and GRAPHICEQ only place handles for channel 0.
        /// </summary>
        private void UpdateFilterPoints(int c)
        {
            this.ReflectMuteOnPolyline(c);

            bool on = true;
            int j;

            if (!this.showmagnitude)
            {
                for (j = 0; j < 31; j++)
                {
                    this.filterpoints[j].Visibility = Visibility.Hidden;
                }
                return;
            }
            else if (this.showsum == true && this.format == DATATYPE.GRAPHICEQ)
            {
                // In the graphic EQ view the sum curve is hidden and curve 0 returns to full
                // opacity even while ShowSum is on; ChangeFormat brings the sum back for the other
                // editing views.
                this.psum.Visibility = Visibility.Hidden;
                this.polyline[0].Opacity = 1.0d;
            }
            // Other channels only get their visibility refreshed.
            if (this.activechan != c) return;

            int cc;

            switch (this.format)
            {
                case DATATYPE.MASTEREQ:
                    if (activechan >= 1) return;
                    for (int i = 0; i < NROFFILTERPOINTS; i++)
                    {
                        if (i < 10)
                        {
                            // A handle is shown only when its band is not bypassed and the channel
                            // is not muted.
                            on = !this.globaldevicedata.mastereqarray[this.activechan, i].eq.bypass && globaldevicedata.mute[this.activechan] == 0;
                            MoveFilterPoint(i, !on, this.globaldevicedata.mastereqarray[this.activechan, i].eq.freq);
                        }
                        else if (i < 14)
                        {
                            // Points 10-13 are two asymmetric bands with two handles each: the
                            // first handle shows freq1 and the second freq2, the latter only for
                            // the ASYMMETRIC type. i is advanced once more here so the loop
                            // continues at the next pair.
                            cc = (i - 10) / 2;
                            on = !this.globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.bypass && globaldevicedata.mute[this.activechan] == 0;
                            MoveFilterPoint(i, !on, this.globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.freq1);
                            MoveFilterPoint(i + 1, !(on && this.globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.type == DSP.FILTERTYPES.ASYMMETRIC),
                              this.globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.freq2);
                            i++;
                        }
                        else
                        {
                            // Handles 14-30 have no band in this view.
                            filterpoints[i].Visibility = Visibility.Hidden;
                        }
                    }
                    break;
                case DATATYPE.GRAPHICEQ:
                    if (activechan >= 1) return;
                    for (int i = 0; i < NROFFILTERPOINTS; i++)
                    {
                        // All 31 handles follow the graphic EQ bands; only bypass hides them here,
                        // not mute.
                        this.MoveFilterPoint(i,
                    this.globaldevicedata.graphicseqarray[this.activechan, i].eq.bypass,
                    this.globaldevicedata.graphicseqarray[this.activechan, i].eq.freq);
                    }
                    break;
                case DATATYPE.LINEARRAYEQ:
                    for (int i = 0; i < 31; i++)
                    {
                        if (i < 5)
                        {
                            on = !this.globaldevicedata.linearrayeqarray[this.activechan, i].eq.bypass && globaldevicedata.mute[this.activechan] == 0;
                            MoveFilterPoint(i, !on, this.globaldevicedata.linearrayeqarray[this.activechan, i].eq.freq);
                        }
                        else
                        {
                            filterpoints[i].Visibility = Visibility.Hidden;
                        }
                    }
                    break;
                case DATATYPE.CHANNELEQ:
                    for (int i = 0; i < 31; i++)
                    {
                        if (i < 10)
                        {
                            on = !this.globaldevicedata.channeleqarray[this.activechan, i].eq.bypass && globaldevicedata.mute[this.activechan] == 0;
                            MoveFilterPoint(i, !on, this.globaldevicedata.channeleqarray[this.activechan, i].eq.freq);
                        }
                        else
                        {
                            filterpoints[i].Visibility = Visibility.Hidden;
                        }
                    }
                    break;
                case DATATYPE.MXOVER:
                    for (int i = 2; i < 31; i++)
                    {
                        filterpoints[i].Visibility = Visibility.Hidden;
                    }
                    // Crossover handles are hidden only when the channel is muted; handle 0
                    // follows the high-pass and handle 1 the low-pass frequency.
                    on = globaldevicedata.mute[activechan] == 0;
                    MoveFilterPoint(0, !on, this.globaldevicedata.xoverarray[activechan].xoverex.xover.hipass.freq);
                    MoveFilterPoint(1, !on, this.globaldevicedata.xoverarray[activechan].xoverex.xover.lopass.freq);
                    break;
                case DATATYPE.FIRHEADER:
                    for (int i = 2; i < 31; i++)
                    {
                        filterpoints[i].Visibility = Visibility.Hidden;
                    }
                    // FIR handles need both an unmuted channel and firbypass equal to 0;
                    // MoveFilterPoint then applies the header.type rule.
                    on = globaldevicedata.mute[activechan] == 0 && globaldevicedata.firbypass[activechan] == 0;
                    MoveFilterPoint(0, !on, this.globaldevicedata.firparameter[activechan].header.fhp);
                    MoveFilterPoint(1, !on, this.globaldevicedata.firparameter[activechan].header.flp);
                    break;
                // The speaker view has no editable handles and no sum.
                case DATATYPE.SPEAKER:
                    psum.Visibility = Visibility.Hidden;
                    for (int i = 0; i < 31; i++)
                    {
                        filterpoints[i].Visibility = Visibility.Hidden;
                    }
                    break;
            }
        }



        /// <summary>
        /// Applies a new Format by redrawing every device channel in the new view and refreshing
        /// the handles. The channel, array, crossover and FIR views also bring back the sum and
        /// fade the channel curves when ShowSum is set, since the graphic EQ and speaker views hide
        /// it. The delay and dynamics formats change nothing on screen.
        /// </summary>
        private void ChangeFormat()
        {
            switch (this.format)
            {
                case DATATYPE.MASTEREQ:
                case DATATYPE.GRAPHICEQ:
                    if (this.globaldevicedata != null)
                    { for (int j = 0; j < globaldevicedata.nrofchannels; j++) this.UpdatePolyLine0(j); }
                    this.UpdateFilterPoints(this.activechan);
                    break;
                case DATATYPE.CHANNELEQ:
                case DATATYPE.LINEARRAYEQ:
                case DATATYPE.MXOVER:
                case DATATYPE.FIRHEADER:
                    if (this.globaldevicedata != null)
                    { for (int j = 0; j < globaldevicedata.nrofchannels; j++) this.UpdatePolyLine0(j); }
                    if (this.showsum == true)
                    {
                        this.psum.Visibility = Visibility.Visible;
                        for (int j = 0; j < globaldevicedata.nrofchannels; j++)
                        {
                            if (polyline[j] != null)
                            {
                                this.polyline[j].Opacity = 0.3d;
                            }
                        }
                    }
                    this.UpdateFilterPoints(this.activechan);
                    break;
                case DATATYPE.SPEAKER:
                    if (this.globaldevicedata != null)
                    { for (int j = 0; j < globaldevicedata.nrofchannels; j++) this.UpdatePolyLine0(j); }

                    this.UpdateFilterPoints(this.activechan);
                    break;
                case DATATYPE.LINEARRAYDELAY:
                case DATATYPE.MASTERDELAY:
                case DATATYPE.OUTPUTDELAY:
                case DATATYPE.MDYNAMICS:
                    break;
            }
        }

        /// <summary>
        /// Draws one band's own dB curve into psingle, shown while the pointer is over its handle.
        /// Only the magnitude view draws anything; in phase view psingle keeps its old points. In
        /// the FIR view the FIR response is drawn whatever eq is.
        /// </summary>
        private void UpdateSinglePolyLine(int c, int eq)
        {
            Point p = new Point();

            if (this.ShowMagnitude == true)
            {
                switch (this.Format)
                {
                    case DATATYPE.MASTEREQ:
                        if (eq < 10)
                        {
                            for (int n = 0; n < this.psingle.Points.Count; n++)
                            {
                                p.X = n;
                                p.Y = this.dbscaler * mastereqpixels[c, eq].logM[n];
                                this.psingle.Points[n] = p;
                            }
                        }
                        else
                        {
                            // Same pairing as elsewhere: points 10-11 are asymmetric band 0, and
                            // 12-13 are band 1.
                            int i2 = (eq - 10) / 2;
                            for (int n = 0; n < this.psingle.Points.Count; n++)
                            {
                                p.X = n;
                                p.Y = this.dbscaler * asymmetriceqpixels[c, i2].logM[n];
                                this.psingle.Points[n] = p;
                            }
                        }
                        break;
                    case DATATYPE.GRAPHICEQ:
                        for (int i1 = 0; i1 < this.psingle.Points.Count; i1++)
                        {
                            p.X = i1;
                            p.Y = this.dbscaler * graphiceqpixels[c, eq].logM[i1];
                            this.psingle.Points[i1] = p;
                        }
                        break;
                    case DATATYPE.LINEARRAYEQ:
                        for (int n = 0; n < this.psingle.Points.Count; n++)
                        {
                            p.X = n;
                            p.Y = this.dbscaler * arrayeqpixels[c, eq].logM[n];
                            this.psingle.Points[n] = p;
                        }
                        break;
                    case DATATYPE.CHANNELEQ:
                        for (int i0 = 0; i0 < this.psingle.Points.Count; i0++)
                        {
                            p.X = i0;
                            p.Y = this.dbscaler * speakereqpixels[c, eq].logM[i0];
                            this.psingle.Points[i0] = p;
                        }
                        break;
                    case DATATYPE.MXOVER:
                        for (int i1 = 0; i1 < this.psingle.Points.Count; i1++)
                        {
                            p.X = i1;
                            p.Y = this.dbscaler * xoverpixels[c, eq].logM[i1];
                            this.psingle.Points[i1] = p;
                        }
                        break;
                    case DATATYPE.FIRHEADER:
                        for (int i1 = 0; i1 < this.psingle.Points.Count; i1++)
                        {
                            p.X = i1;
                            p.Y = this.dbscaler * firpixels[c].logM[i1];
                            this.psingle.Points[i1] = p;
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// Converts channel c's response for the current Format into screen points, then refreshes
        /// the handles and, when shown, the sum. Phase views wrap the angle to about ±180° and
        /// scale it by 230/360. Magnitude views set dbscaler from the range flag and draw 20·log10
        /// of the combined linear gain. ShowResult switches from the stage's own total to the whole
        /// chain, and ShowSpeaker multiplies in the speaker response.
        /// </summary>
        public void UpdatePolyLine0(int c)
        {
            if (this.polyline[c] == null) return;
            Point p = new Point();

            switch (this.Format)
            {
                case DATATYPE.MASTEREQ:
                    if (c < polyline.Length)
                    {
                        if (!this.ShowMagnitude)
                        {
                            for (int j0 = 0; j0 < this.polyline[c].Points.Count; j0++)
                            {
                                double ph;
                                // Without ShowResult, the master view shows the master and
                                // asymmetric totals together; the graphic EQ is not part of it.
                                if (showresult) ph = firpixels0[c].degPh[j0];
                                else ph = mastereqpixels0[c].degPh[j0] + asymmetriceqpixels0[c].degPh[j0];

                                if (showspeaker) ph += speakerpixels[c].degPh[j0];

                                // The C# remainder keeps the sign, so the angle is first brought
                                // into (-360, 360) and then folded: 270 becomes -90, -450 becomes
                                // -90, and -200 becomes 160.
                                ph %= 360;
                                if (ph < -180) ph += 360;
                                else if (ph > 180) ph -= 360;

                                p.X = j0;
                                // ±180° lands at ±115 pixels, and 90° at 57.5.
                                p.Y = 230.0 / 360.0 * ph;
                                this.polyline[c].Points[j0] = p;
                            }
                        }
                        else
                        {
                            if (this.show50db == false)
                            {
                                // 25 dB range: a height of 250 gives 10 pixels per dB.
                                this.dbscaler = this.bodeplot.Height / 25.0;
                            }
                            else
                            {
                                this.dbscaler = this.bodeplot.Height / 50.0;
                            }

                            double re, im, dim, ph;

                            for (int j0 = 0; j0 < this.polyline[c].Points.Count; j0++)
                            {
                                if (showresult == true)
                                {
                                    dim = firpixels0[c].linM[j0];
                                    ph = firpixels0[c].radPh[j0];
                                }
                                else
                                {
                                    dim = mastereqpixels0[c].linM[j0] * asymmetriceqpixels0[c].linM[j0];
                                    ph = mastereqpixels0[c].radPh[j0] + asymmetriceqpixels0[c].radPh[j0];
                                }

                                if (showspeaker == true)
                                {
                                    // The speaker level is scaled by the speaker count and the
                                    // Grille factor before combining, the same weighting the sum
                                    // curve uses.
                                    dim *= speakerpixels[c].linM[j0] * globaldevicedata.nrofspk[c] * globaldevicedata.Grille[c];
                                    ph += speakerpixels[c].radPh[j0];
                                }

                                re = Math.Cos(ph) * dim;
                                im = Math.Sin(ph) * dim;

                                // Since cos² + sin² = 1, this is 20·log10 of |dim|: dim = 0.5
                                // gives about -6.02 dB, a Y of about -30.1 at 5 pixels per dB.
                                double newdb = 10.0 * Math.Log10(re * re + im * im);

                                p.Y = dbscaler * newdb;
                                p.X = j0;
                                // A zero gain gives negative infinity from the log, and this view
                                // replaces it with -10000.
                                if (Double.IsNegativeInfinity(p.Y) == true)
                                {
                                    p.Y = -10000.0d;
                                }
                                this.polyline[c].Points[j0] = p;
                            }
                        }
                    }
                    break;
                case DATATYPE.GRAPHICEQ:
                    if (c < polyline.Length)
                    {
                        if (!this.ShowMagnitude)
                        {
                            for (int j0 = 0; j0 < this.polyline[c].Points.Count; j0++)
                            {
                                // The graphic EQ view always draws its own total and ignores
                                // ShowResult and ShowSpeaker.
                                double ph = graphiceqpixels0[c].degPh[j0];

                                ph %= 360;
                                if (ph < -180) ph += 360;
                                else if (ph > 180) ph -= 360;

                                p.X = j0;
                                p.Y = 230.0 / 360.0 * ph;
                                this.polyline[c].Points[j0] = p;
                            }
                        }
                        else
                        {
                            if (this.show50db == false)
                            {
                                this.dbscaler = this.bodeplot.Height / 25.0;
                            }
                            else
                            {
                                this.dbscaler = this.bodeplot.Height / 50.0;
                            }

                            for (int j0 = 0; j0 < this.polyline[c].Points.Count; j0++)
                            {
                                p.X = j0;
                                // Magnitude here comes straight from the summed dB values rather
                                // than from linM.
                                p.Y = dbscaler * graphiceqpixels0[c].logM[j0];
                                this.polyline[c].Points[j0] = p;
                            }
                        }
                    }
                    break;
                // Same scheme as the master view, with the array EQ total as the stage's own
                // curve.
                case DATATYPE.LINEARRAYEQ:
                    if (!this.ShowMagnitude)
                    {
                        for (int j0 = 0; j0 < this.polyline[c].Points.Count; j0++)
                        {
                            double ph;
                            if (showresult) ph = firpixels0[c].degPh[j0];
                            else ph = arrayeqpixels0[c].degPh[j0];

                            if (showspeaker) ph += speakerpixels[c].degPh[j0];

                            ph %= 360;
                            if (ph < -180) ph += 360;
                            else if (ph > 180) ph -= 360;

                            p.X = j0;
                            p.Y = 230.0 / 360.0 * ph;
                            this.polyline[c].Points[j0] = p;
                        }
                    }
                    else
                    {
                        if (this.show50db == false)
                        {
                            this.dbscaler = this.bodeplot.Height / 25.0;
                        }
                        else
                        {
                            this.dbscaler = this.bodeplot.Height / 50.0;
                        }

                        double re, im, dim, ph;

                        for (int j0 = 0; j0 < this.polyline[c].Points.Count; j0++)
                        {
                            if (showresult == true)
                            {
                                dim = firpixels0[c].linM[j0];
                                ph = firpixels0[c].radPh[j0];
                            }
                            else
                            {
                                dim = arrayeqpixels0[c].linM[j0];
                                ph = arrayeqpixels0[c].radPh[j0];
                            }

                            if (showspeaker == true)
                            {
                                dim *= speakerpixels[c].linM[j0] * globaldevicedata.nrofspk[c] * globaldevicedata.Grille[c];
                                ph += speakerpixels[c].radPh[j0];
                            }

                            re = Math.Cos(ph) * dim;
                            im = Math.Sin(ph) * dim;

                            double newdb = 10.0 * Math.Log10(re * re + im * im);

                            p.Y = dbscaler * newdb;
                            p.X = j0;

                            this.polyline[c].Points[j0] = p;
                        }
                    }
                    break;
                // Same scheme, with the channel EQ total as the stage's own curve.
                case DATATYPE.CHANNELEQ:
                    if (!this.ShowMagnitude)
                    {
                        for (int j0 = 0; j0 < this.polyline[c].Points.Count; j0++)
                        {
                            double ph;

                            if (showresult) ph = firpixels0[c].degPh[j0];
                            else ph = speakereqpixels0[c].degPh[j0];

                            if (showspeaker) ph += speakerpixels[c].degPh[j0];


                            ph %= 360;
                            if (ph < -180) ph += 360;
                            else if (ph > 180) ph -= 360;

                            p.X = j0;
                            p.Y = 230.0 / 360.0 * ph;
                            this.polyline[c].Points[j0] = p;
                        }
                    }
                    else
                    {
                        if (this.show50db == false)
                        {
                            this.dbscaler = this.bodeplot.Height / 25.0;
                        }
                        else
                        {
                            this.dbscaler = this.bodeplot.Height / 50.0;
                        }

                        double re, im, dim, ph;

                        for (int j0 = 0; j0 < this.polyline[c].Points.Count; j0++)
                        {
                            if (showresult == true)
                            {
                                dim = firpixels0[c].linM[j0];
                                ph = firpixels0[c].radPh[j0];
                            }
                            else
                            {
                                dim = speakereqpixels0[c].linM[j0];
                                ph = speakereqpixels0[c].radPh[j0];
                            }
                            if (showspeaker == true)
                            {
                                dim *= speakerpixels[c].linM[j0] * globaldevicedata.nrofspk[c] * globaldevicedata.Grille[c];
                                ph += speakerpixels[c].radPh[j0];
                            }

                            re = Math.Cos(ph) * dim;
                            im = Math.Sin(ph) * dim;

                            double newdb = 10.0 * Math.Log10(re * re + im * im);

                            p.Y = dbscaler * newdb;
                            p.X = j0;

                            this.polyline[c].Points[j0] = p;
                        }
                    }
                    break;
                // Same scheme, with the crossover total as the stage's own curve.
                case DATATYPE.MXOVER:
                    if (!this.ShowMagnitude)
                    {
                        for (int j0 = 0; j0 < this.polyline[c].Points.Count; j0++)
                        {
                            float ph;
                            if (showresult) ph = (float)firpixels0[c].degPh[j0];
                            else ph = (float)xoverpixels0[c].degPh[j0];

                            if (showspeaker) ph += (float)speakerpixels[c].degPh[j0];

                            // This view wraps in float and folds at >= 180, so exactly 180° is
                            // drawn as -180° (-115 pixels), whereas the other views keep 180° at
                            // +115.
                            ph %= 360;
                            if (ph < -180) ph += 360;
                            else if (ph >= 180) ph -= 360;

                            p.X = j0;
                            p.Y = 230.0 / 360.0 * ph;
                            this.polyline[c].Points[j0] = p;
                        }
                    }
                    else
                    {
                        if (this.show50db == false)
                        {
                            this.dbscaler = this.bodeplot.Height / 25.0;
                        }
                        else
                        {
                            this.dbscaler = this.bodeplot.Height / 50.0;
                        }

                        double re, im, dim, ph;

                        for (int j0 = 0; j0 < this.polyline[c].Points.Count; j0++)
                        {
                            if (showresult == true)
                            {
                                dim = firpixels0[c].linM[j0];
                                ph = firpixels0[c].radPh[j0];
                            }
                            else
                            {
                                dim = xoverpixels0[c].linM[j0];
                                ph = xoverpixels0[c].radPh[j0];
                            }

                            if (showspeaker == true)
                            {
                                dim *= speakerpixels[c].linM[j0] * globaldevicedata.nrofspk[c] * globaldevicedata.Grille[c];
                                ph += speakerpixels[c].radPh[j0];
                            }

                            re = Math.Cos(ph) * dim;
                            im = Math.Sin(ph) * dim;

                            double newdb = 10.0 * Math.Log10(re * re + im * im);

                            p.Y = dbscaler * newdb;
                            p.X = j0;

                            this.polyline[c].Points[j0] = p;
                        }
                    }
                    break;
                // The FIR view draws the whole chain in firpixels0 whether or not ShowResult is
                // set.
                case DATATYPE.FIRHEADER:
                    if (!this.ShowMagnitude)
                    {
                        for (int j0 = 0; j0 < this.polyline[c].Points.Count; j0++)
                        {
                            double ph;

                            if (showresult) ph = firpixels0[c].degPh[j0];
                            else ph = firpixels0[c].degPh[j0];

                            if (showspeaker) ph += speakerpixels[c].degPh[j0];

                            ph %= 360;
                            if (ph < -180) ph += 360;
                            else if (ph > 180) ph -= 360;

                            p.X = j0;
                            p.Y = 230.0 / 360.0 * ph;
                            this.polyline[c].Points[j0] = p;
                        }
                    }
                    else
                    {
                        if (this.show50db == false)
                        {
                            this.dbscaler = this.bodeplot.Height / 25.0;
                        }
                        else
                        {
                            this.dbscaler = this.bodeplot.Height / 50.0;
                        }

                        double re, im, dim, ph;

                        for (int j0 = 0; j0 < this.polyline[c].Points.Count; j0++)
                        {
                            if (showresult == true)
                            {
                                dim = firpixels0[c].linM[j0];
                                ph = firpixels0[c].radPh[j0];
                            }
                            else
                            {
                                dim = firpixels0[c].linM[j0];
                                ph = firpixels0[c].radPh[j0];
                            }

                            if (showspeaker == true)
                            {
                                dim *= speakerpixels[c].linM[j0] * globaldevicedata.nrofspk[c] * globaldevicedata.Grille[c];
                                ph += speakerpixels[c].radPh[j0];
                            }

                            re = Math.Cos(ph) * dim;
                            im = Math.Sin(ph) * dim;

                            double newdb = 10.0 * Math.Log10(re * re + im * im);

                            p.Y = dbscaler * newdb;
                            p.X = j0;

                            this.polyline[c].Points[j0] = p;
                        }
                    }
                    break;
                // The speaker view draws the loaded speaker response alone, without speaker count
                // or Grille scaling.
                case DATATYPE.SPEAKER:
                    if (!this.ShowMagnitude)
                    {
                        for (int j0 = 0; j0 < this.polyline[c].Points.Count; j0++)
                        {
                            double ph = speakerpixels[c].degPh[j0];
                            ph %= 360;
                            if (ph < -180) ph += 360;
                            else if (ph > 180) ph -= 360;

                            p.X = j0;
                            p.Y = 230.0 / 360.0 * ph;
                            this.polyline[c].Points[j0] = p;
                        }
                    }
                    else
                    {
                        if (this.show50db == false)
                        {
                            this.dbscaler = this.bodeplot.Height / 25.0;
                        }
                        else
                        {
                            this.dbscaler = this.bodeplot.Height / 50.0;
                        }
                        for (int j0 = 0; j0 < this.polyline[c].Points.Count; j0++)
                        {
                            double re, im;
                            if (showresult == true)
                            {
                                re = (Math.Cos(speakerpixels[c].radPh[j0])) * speakerpixels[c].linM[j0];
                                im = (Math.Sin(speakerpixels[c].radPh[j0])) * speakerpixels[c].linM[j0];
                            }
                            else
                            {
                                re = (Math.Cos(speakerpixels[c].radPh[j0])) * speakerpixels[c].linM[j0];
                                im = (Math.Sin(speakerpixels[c].radPh[j0])) * speakerpixels[c].linM[j0];

                            }
                            double newdb = 10.0 * Math.Log10(re * re + im * im);

                            p.Y = dbscaler * newdb;
                            p.X = j0;

                            this.polyline[c].Points[j0] = p;
                        }
                    }
                    break;
                case DATATYPE.LINEARRAYDELAY:
                    break;
                case DATATYPE.MASTERDELAY:
                    break;
                case DATATYPE.OUTPUTDELAY:
                    break;
                case DATATYPE.MDYNAMICS:
                    break;
            }
            // Every curve update also refreshes the handles, and the sum while it is on.
            UpdateFilterPoints(c);
            if (showsum == true) CalculateSum0(ref psum);
        }

        /// <summary>
        /// Makes channel c the emphasised curve: the previously emphasised curve returns to z-index
        /// 1 and thickness 1, c gets z-index 2 and thickness 2, and every handle takes c's colour.
        /// Traced through ActiveChannel: 0 to 3 sets prevchan to 3; 3 to 5 resets curve 3 and sets
        /// prevchan to 5, so prevchan always names the curve currently drawn thick.
        /// </summary>
        private void BringFilterCurveToForeground(int c)
        {
            SolidColorBrush fill = new SolidColorBrush(ALSALIX.Main.GetChannelColor(c));

            if (this.prevchan > -1)
            {
                Panel.SetZIndex(polyline[prevchan], 1);
                polyline[prevchan].StrokeThickness = 1;
            }
            this.prevchan = this.activechan;

            this.activechan = c;
            Panel.SetZIndex(polyline[activechan], 2);
            polyline[activechan].StrokeThickness = 2;

            for (int i = 0; i < NROFFILTERPOINTS; i++)
            {
                this.filterpoints[i].Stroke = fill;
            }

            this.UpdateFilterPoints(c);
        }

        /// <summary>
        /// The setter stores activechan before BringFilterCurveToForeground runs, which is what
        /// makes prevchan follow the emphasised curve.
        /// </summary>
        public int ActiveChannel
        {
            get { return this.activechan; }
            set
            {
                this.activechan = value;
                this.BringFilterCurveToForeground(value);
            }
        }

        /// <summary>
        /// White glow with zero offset and an 8-pixel blur around the active curve while one of its
        /// handles is hovered.
        /// </summary>
        private void AddEffect()
        {
            DropShadowEffect br = new DropShadowEffect();
            br.Color = Color.FromArgb(255, 255, 255, 255);
            br.ShadowDepth = 0;
            br.BlurRadius = 8d;
            polyline[this.activechan].Effect = br;
        }

        private void RemoveEffect()
        {
            polyline[this.activechan].Effect = null;
        }

        /// <summary>
        /// Ends a hover or drag: removes the glow on Windows NT 6 and later, the only systems where
        /// it is added, hides the single-band curve and notifies HIGHLIGHT with b set to false.
        /// ni.filterpoint keeps the last hovered index.
        /// </summary>
        private void RemoveHilite()
        {
            // Windows NT with major version 6 or higher.
            bool win7 = (System.Environment.OSVersion.Platform == System.PlatformID.Win32NT)
              && (System.Environment.OSVersion.Version.Major >= 6);

            if (win7 == true)
            {
                if (polyline[this.activechan].BitmapEffect == null)
                {
                    RemoveEffect();
                }
                else
                {
                    polyline[this.activechan].BitmapEffect = null;
                }
            }

            if (psingle.Visibility == Visibility.Visible)
            {
                psingle.Visibility = Visibility.Hidden;
            }

            ni.ni = NOFIFYINFO.HIGHLIGHT;
            ni.b = false;
            SendNotify();
        }

        /// <summary>
        /// Setting Format redraws everything for that view through ChangeFormat.
        /// </summary>
        public DATATYPE Format
        {
            get { return (this.format); }
            set
            {
                this.format = value;
                this.ChangeFormat();
            }
        }

        /// <summary>
        /// Passes the current ni to the listener, if there is one; the listener's return value is
        /// discarded and 0 is returned.
        /// </summary>
        int SendNotify()
        {
            if (BodeplotNotify != null)
            { BodeplotNotify(ni); }
            return 0;
        }

        /// <summary>
        /// Applies a left-button drag: new frequency f and gain g for the handle in ni.filterpoint
        /// on the active channel, followed by the full recalculation and redraw order and a
        /// FREQGAIN notification. f is clamped to 20 Hz - 20 kHz and g to -18..+12 dB, so a drag to
        /// 25 kHz and +15 dB stores 20000 and 12.
        /// </summary>
        private void ChangeFreqGainValues(double f, double g)
        {
            if (f > 20000)
                f = 20000.0;
            else
                if (f < 20)
                    f = 20.0;

            if (g > 12)
                g = 12.0;
            else
                if (g < -18)
                    g = -18.0;

            int cc, cc0; // Asymmetric parameters

            // Formats without a case here return before any recalculation.
            switch (this.Format)
            {
                case DATATYPE.MASTEREQ:
                    if (ni.filterpoint < 10)
                    {
                        this.globaldevicedata.mastereqarray[this.activechan, ni.filterpoint].eq.freq = (float)f;
                        this.globaldevicedata.mastereqarray[this.activechan, ni.filterpoint].eq.gain = (float)g;
                        // Each edit ends with Parameter at the shared sample rate before the
                        // curves are recalculated.
                        this.globaldevicedata.mastereqarray[this.activechan, ni.filterpoint].Parameter((float)coeff.samplerate);
                    }
                    else
                    {
                        // cc picks the asymmetric band and cc0 which of its two handles was moved:
                        // 0 for freq1, 1 for freq2.
                        cc = (ni.filterpoint - 10) / 2;
                        cc0 = (ni.filterpoint - 10) % 2;
                        if (cc0 == 0)
                        {
                            // For the ASYMMETRIC type freq1 must stay below freq2, so a move past
                            // it is ignored: with freq2 = 2000, dragging the first handle to 2500
                            // keeps the old freq1. For other types freq1 follows the pointer and
                            // pushes freq2 up with it.
                            if (this.globaldevicedata.asymmetriceqarray[activechan, cc].eq.type == DSP.FILTERTYPES.ASYMMETRIC)
                            {
                                if ((float)f < globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.freq2)
                                {
                                    this.globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.freq1 = (float)f;
                                }
                            }
                            else
                            {
                                this.globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.freq1 = (float)f;
                                if ((float)f > this.globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.freq2)
                                {
                                    this.globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.freq2 = (float)f;
                                }
                            }
                        }
                        else
                        {
                            // The second handle is only accepted above freq1.
                            if ((float)f > globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.freq1)
                            {
                                this.globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.freq2 = (float)f;
                            }
                        }
                        // The gain is applied even when the frequency move was rejected.
                        this.globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.gain = (float)g;
                        this.globaldevicedata.asymmetriceqarray[this.activechan, cc].Parameter((float)coeff.samplerate);
                    }
                    break;
                case DATATYPE.CHANNELEQ:
                    this.globaldevicedata.channeleqarray[this.activechan, ni.filterpoint].eq.freq = (float)f;
                    this.globaldevicedata.channeleqarray[this.activechan, ni.filterpoint].eq.gain = (float)g;
                    this.globaldevicedata.channeleqarray[this.activechan, ni.filterpoint].Parameter((float)coeff.samplerate);
                    break;
                case DATATYPE.LINEARRAYEQ:
                    this.globaldevicedata.linearrayeqarray[this.activechan, ni.filterpoint].eq.freq = (float)f;
                    this.globaldevicedata.linearrayeqarray[this.activechan, ni.filterpoint].eq.gain = (float)g;
                    this.globaldevicedata.linearrayeqarray[this.activechan, ni.filterpoint].Parameter((float)coeff.samplerate);
                    break;
                case DATATYPE.GRAPHICEQ:
                    // Graphic EQ bands have fixed frequencies, so only the gain changes; the
                    // chained assignment writes the same value to both places.
                    this.globaldevicedata.graphiceq[this.activechan].v[ni.filterpoint] = this.globaldevicedata.graphicseqarray[this.activechan, ni.filterpoint].eq.gain = (float)g;
                    this.globaldevicedata.graphicseqarray[this.activechan, ni.filterpoint].Parameter((float)coeff.samplerate);
                    break;
                case DATATYPE.MXOVER:
                    switch (ni.filterpoint)
                    {
                        // Crossover handles only move the frequency; g is not applied here, and
                        // this branch does not call Parameter.
                        case 0: this.globaldevicedata.xoverarray[this.activechan].xoverex.xover.hipass.freq = (float)f; break;
                        case 1: this.globaldevicedata.xoverarray[this.activechan].xoverex.xover.lopass.freq = (float)f; break;
                    }
                    break;
                case DATATYPE.FIRHEADER:
                    switch (ni.filterpoint)
                    {
                        case 0:
                            // With header.type 2 both handles exist and the high-pass may not pass
                            // the low-pass; a rejected move returns before any recalculation or
                            // notification.
                            if (this.globaldevicedata.firparameter[this.activechan].header.type == 2)
                            {
                                if (f > this.globaldevicedata.firparameter[this.activechan].header.flp)
                                    return;
                            }
                            this.globaldevicedata.firparameter[this.activechan].header.fhp = (float)f;
                            break;
                        case 1:
                            if (this.globaldevicedata.firparameter[this.activechan].header.type == 2)
                            {
                                if (f < this.globaldevicedata.firparameter[this.activechan].header.fhp)
                                    return;
                            }
                            this.globaldevicedata.firparameter[this.activechan].header.flp = (float)f;
                            break;
                    }
                    break;
                default:
                    return;
            }

            // Recalculation order: the band's curve, its stage total, the later stages, then the
            // single-band curve, the channel curve and the handles. CalculateFilter has no
            // FIRHEADER case, so in the FIR view only the chain is recombined around the existing
            // firpixels.
            this.CalculateFilter(this.Format, this.activechan, ni.filterpoint);
            this.CalculateFilter0(this.Format, this.activechan);
            this.CalculateFilter00(this.Format, this.activechan);

            this.UpdateSinglePolyLine(this.activechan, ni.filterpoint);
            this.UpdatePolyLine0(this.activechan);
            this.UpdateFilterPoints(this.activechan);
            ni.ni = NOFIFYINFO.FREQGAIN;
            this.SendNotify();
        }

        /// <summary>
        /// Clamps a quality value. Anything below 0.4 becomes 0.4. Low-pass, high-pass and all-pass
        /// filters with the 12 dB slope are capped at 2, and every other case at 40: a 12 dB
        /// low-pass asked for 5 gets 2, and any other type asked for 50 gets 40.
        /// </summary>
        private double LimitQ(ref DSP.EQPARAMETER eq, double q)
        {
            if (q < 0.4) { q = 0.4; }
            else
            {
                if ((eq.type == DSP.FILTERTYPES.LOPASS || eq.type == DSP.FILTERTYPES.HIPASS) && eq.slope == DSP.SLOPE_TYPES.TWELVE_DB_SLOPE && q > 2.0) { q = 2.0; }
                else if (eq.type == DSP.FILTERTYPES.ALLPASS && eq.slope == DSP.SLOPE_TYPES.TWELVE_DB_SLOPE && q > 2.0) { q = 2.0; }
                else if (q > 40.0) { q = 40; }
            }
            return (q);
        }

        /// <summary>
        /// Same limits as LimitQ, with the ASYMMETRIC type also capped at 2.
        /// </summary>
        private double AsymmetricLimitQ(ref DSP.ASYMMETRICEQPARAMETER eq, double q)
        {
            if (q < 0.4) { q = 0.4; }
            else
            {
                if ((eq.type == DSP.FILTERTYPES.LOPASS || eq.type == DSP.FILTERTYPES.HIPASS) && eq.slope == DSP.SLOPE_TYPES.TWELVE_DB_SLOPE && q > 2.0) { q = 2.0; }
                else if (eq.type == DSP.FILTERTYPES.ALLPASS && eq.slope == DSP.SLOPE_TYPES.TWELVE_DB_SLOPE && q > 2.0) { q = 2.0; }
                else if (eq.type == DSP.FILTERTYPES.ASYMMETRIC && q > 2.0) { q = 2.0; }
                else if (q > 40.0) { q = 40; }
            }
            return (q);
        }

        /// <summary>
        /// Applies a right-button drag as a new quality for the hovered handle's band, clamped per
        /// filter type, then runs the same recalculation order as ChangeFreqGainValues and notifies
        /// QUALITY. The crossover, FIR and speaker views return without any change.
        /// </summary>
        private void ChangeQualityValue(double q)
        {
            switch (this.Format)
            {
                case DATATYPE.MASTEREQ:
                    if (ni.filterpoint < 10)
                    {
                        q = LimitQ(ref globaldevicedata.mastereqarray[this.activechan, ni.filterpoint].eq, q);
                        this.globaldevicedata.mastereqarray[this.activechan, ni.filterpoint].eq.quality = (float)q;
                        this.globaldevicedata.mastereqarray[this.activechan, ni.filterpoint].Parameter((float)this.coeff.samplerate);
                    }
                    else
                    {
                        int cc = (ni.filterpoint - 10) / 2;
                        int cc0 = (ni.filterpoint - 10) % 2;
                        // Each asymmetric handle has its own quality: the first handle sets
                        // quality1, the second quality2.
                        q = AsymmetricLimitQ(ref globaldevicedata.asymmetriceqarray[this.activechan, cc].eq, q);
                        if (cc0 == 0) this.globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.quality1 = (float)q;
                        else this.globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.quality2 = (float)q;
                        this.globaldevicedata.asymmetriceqarray[this.activechan, cc].Parameter((float)this.coeff.samplerate);
                    }
                    break;
                case DATATYPE.CHANNELEQ:
                    q = LimitQ(ref globaldevicedata.channeleqarray[this.activechan, ni.filterpoint].eq, q);
                    this.globaldevicedata.channeleqarray[this.activechan, ni.filterpoint].eq.quality = (float)q;
                    this.globaldevicedata.channeleqarray[this.activechan, ni.filterpoint].Parameter((float)this.coeff.samplerate);
                    break;
                case DATATYPE.LINEARRAYEQ:
                    q = LimitQ(ref globaldevicedata.linearrayeqarray[this.activechan, ni.filterpoint].eq, q);
                    this.globaldevicedata.linearrayeqarray[this.activechan, ni.filterpoint].eq.quality = (float)q;
                    this.globaldevicedata.linearrayeqarray[this.activechan, ni.filterpoint].Parameter((float)this.coeff.samplerate);
                    break;
                case DATATYPE.GRAPHICEQ:
                    // The graphic EQ shares one quality, 3 to 10, across all 31 bands, so every
                    // band is re-parameterised and recalculated.
                    if (q < 3.0) { q = 3.0; }
                    else if (q > 10.0) { q = 10.0; }
                    this.globaldevicedata.graphiceq[this.activechan].quality = (float)q;
                    for (int i = 0; i < NROFFILTERPOINTS; i++)
                    {
                        this.globaldevicedata.graphicseqarray[this.activechan, i].eq.quality = (float)q;
                        this.globaldevicedata.graphicseqarray[this.activechan, i].Parameter((float)this.coeff.samplerate);
                        this.CalculateFilter(DATATYPE.GRAPHICEQ, this.activechan, i);
                    }
                    break;
                default:
                    return;
            }
            this.CalculateFilter(this.Format, this.activechan, ni.filterpoint);
            this.CalculateFilter0(this.Format, this.activechan);
            this.CalculateFilter00(this.Format, this.activechan);

            this.UpdateSinglePolyLine(this.activechan, ni.filterpoint);
            this.UpdatePolyLine0(this.activechan);
            this.UpdateFilterPoints(this.activechan);
            ni.ni = NOFIFYINFO.QUALITY;
            this.SendNotify();
        }

        /// <summary>
        /// Loads the starting value for a drag into dragvalue.Y, the gain for the left button and
        /// the quality for the right, taken from the band under ni.filterpoint. It returns true in
        /// every case, so mouse capture always starts.
        /// </summary>
        private bool GetVerticalValueForPoint(bool leftbutton, double Y)
        {
            switch (this.Format)
            {
                case DATATYPE.MASTEREQ:
                    if (leftbutton == true)
                    {
                        if (ni.filterpoint < 10)
                            this.dragvalue.Y = (double)this.globaldevicedata.mastereqarray[this.activechan, ni.filterpoint].eq.gain;
                        else
                        {
                            int cc = (ni.filterpoint - 10) / 2;
                            this.dragvalue.Y = (double)this.globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.gain;
                        }
                    }
                    else
                    {
                        if (ni.filterpoint < 10)
                            this.dragvalue.Y = (double)this.globaldevicedata.mastereqarray[this.activechan, ni.filterpoint].eq.quality;
                        else
                        {
                            int cc = (ni.filterpoint - 10) / 2;
                            int cc0 = (ni.filterpoint - 10) % 2;
                            if (cc0 == 0)
                                this.dragvalue.Y = (double)this.globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.quality1;
                            else
                                this.dragvalue.Y = (double)this.globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.quality2;
                        }
                    }
                    return (true);
                case DATATYPE.CHANNELEQ:
                    if (leftbutton == true)
                    {
                        this.dragvalue.Y = (double)this.globaldevicedata.channeleqarray[this.activechan, ni.filterpoint].eq.gain;
                    }
                    else
                    {
                        this.dragvalue.Y = (double)this.globaldevicedata.channeleqarray[this.activechan, ni.filterpoint].eq.quality;
                    }
                    return (true);
                case DATATYPE.LINEARRAYEQ:
                    if (leftbutton == true)
                    {
                        this.dragvalue.Y = (double)this.globaldevicedata.linearrayeqarray[this.activechan, ni.filterpoint].eq.gain;
                    }
                    else
                    {
                        this.dragvalue.Y = (double)this.globaldevicedata.linearrayeqarray[this.activechan, ni.filterpoint].eq.quality;
                    }
                    return (true);
                case DATATYPE.GRAPHICEQ:
                    if (leftbutton == true)
                    {
                        this.dragvalue.Y = (double)(this.globaldevicedata.graphiceq[this.activechan].v[ni.filterpoint] = this.globaldevicedata.graphicseqarray[this.activechan, ni.filterpoint].eq.gain);
                    }
                    else
                    {
                        this.dragvalue.Y = (double)this.globaldevicedata.graphiceq[this.activechan].quality;
                    }
                    return (true);

                // The FIR view stores the handle's frequency here; ChangeFreqGainValues takes the
                // frequency from the pointer's column and does not use the gain argument in the
                // FIR view.
                case DATATYPE.FIRHEADER:
                    switch (ni.filterpoint)
                    {
                        case 0: this.dragvalue.Y = (double)this.globaldevicedata.firparameter[this.activechan].header.fhp; break;
                        case 1: this.dragvalue.Y = (double)this.globaldevicedata.firparameter[this.activechan].header.flp; break;
                        default: this.dragvalue.Y = 0.0; break;
                    }
                    return (true);
            }
            return (true);
        }

        #endregion
        #region ##### BODEPLOT #####

        /// <summary>
        /// Hover handler for the handles, whose Tag gives the point index. Entering draws that band
        /// alone in psingle, adds the glow on Windows NT 6 and later, and notifies HIGHLIGHT with
        /// the index, which also becomes ni.filterpoint for a following drag. Leaving clears the
        /// hover flag but keeps the highlight while the canvas holds capture, so a drag that
        /// outruns the handle is not interrupted.
        /// </summary>
        private void bodeplot_IsMouseDirectlyOverChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            Ellipse el = sender as Ellipse;
            int x = Int32.Parse(el.Tag.ToString());

            if ((bool)e.NewValue == true)
            {
                this.mouseoverfilterpoint = true;
                this.UpdateSinglePolyLine(this.activechan, x);
                if (psingle.Visibility == Visibility.Hidden)
                {
                    psingle.Visibility = Visibility.Visible;
                }

                bool win7 = (System.Environment.OSVersion.Platform == System.PlatformID.Win32NT)
                    && (System.Environment.OSVersion.Version.Major >= 6);
                if (win7 == true)
                {
                    AddEffect();
                }

                ni.ni = NOFIFYINFO.HIGHLIGHT;
                ni.filterpoint = x;
                ni.b = (bool)e.NewValue;
                SendNotify();

            }
            else
            {
                this.mouseoverfilterpoint = false;
                if (!bodeplot.IsMouseCaptured)
                {
                    RemoveHilite();
                }
            }
        }

        /// <summary>
        /// While the canvas holds capture, a pressed button edits the hovered band relative to the
        /// drag start. Without capture, a pressed button over a handle records the start, loads the
        /// band's current value and captures the mouse, so editing begins on the first move with
        /// the button down rather than on the press itself.
        /// </summary>
        private void bodeplot_MouseMove(object sender, MouseEventArgs e)
        {
            Canvas c = sender as Canvas;
            Point p = e.GetPosition(c);

            if (bodeplot.IsMouseCaptured)
            {
                if (e.RightButton == MouseButtonState.Pressed)
                {
                    // Quality changes with the signed square of the vertical distance, divided by
                    // 4 and by dbscaler: 10 pixels at 5 pixels per dB add 10·10/4/5 = 5, while 2
                    // pixels add only 0.2, which gives fine control near the start.
                    double dy = p.Y - this.dragpoint.Y;
                    double dy2 = Math.Abs(dy);
                    if (dy != 0.0)
                    {
                        ChangeQualityValue(this.dragvalue.Y + dy * dy2 / 4d / dbscaler);
                    }
                }
                else if (e.LeftButton == MouseButtonState.Pressed)
                {
                    // The frequency follows the pointer's column, and the gain is the starting
                    // gain plus the vertical distance in dB: 10 pixels at 5 pixels per dB add 2
                    // dB.
                    double dy = p.Y - this.dragpoint.Y;
                    double dx = p.X - this.dragpoint.X;
                    if (dy != 0.0 || dx != 0.0)
                    {
                        ChangeFreqGainValues(DSP.FA.GetFreqForPoint(coeff.nrofpoints, (int)p.X), this.dragvalue.Y + dy / dbscaler);
                    }
                }
            }
            else
            {
                if (this.mouseoverfilterpoint == true && e.LeftButton == MouseButtonState.Pressed)
                {
                    this.dragpoint.Y = p.Y;
                    this.dragpoint.X = p.X;
                    if (GetVerticalValueForPoint(true, p.Y))
                        bodeplot.CaptureMouse();
                    this.Cursor = Cursors.Hand;
                }
                else if (this.mouseoverfilterpoint == true && e.RightButton == MouseButtonState.Pressed)
                {
                    this.dragpoint.Y = p.Y;
                    this.dragpoint.X = p.X;
                    if (GetVerticalValueForPoint(false, p.Y))
                        bodeplot.CaptureMouse();
                    this.Cursor = Cursors.Hand;
                }
            }
        }

        /// <summary>
        /// Ends a drag started with either button; without capture nothing happens.
        /// </summary>
        private void MouseButtonUp()
        {
            if (bodeplot.IsMouseCaptured)
            {
                this.Cursor = Cursors.Arrow;
                bodeplot.ReleaseMouseCapture();
                RemoveHilite();
            }
        }

        private void bodeplot_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            MouseButtonUp();
        }

        private void bodeplot_MouseRightButtonUp(object sender, MouseButtonEventArgs e)
        {
            MouseButtonUp();
        }



        /// <summary>
        /// Fills the shared tooltip for the handle whose Tag gives its index, in the active
        /// channel's colour. Frequencies below 1000 are shown in Hz with one decimal and higher
        /// ones in kHz, so 2500 shows as 2.5 kHz. Low- and high-pass bands show their slope, plus
        /// the quality for the 12 dB slope; other bands show their gain.
        /// </summary>
        private void e_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
            Ellipse el = sender as Ellipse;
            int x = Int32.Parse(el.Tag.ToString());

            int cc, cc0;
            float f, q;
            float fv;


            switch (this.Format)
            {
                case DATATYPE.MASTEREQ:
                    info.tb1.Foreground = ((SolidColorBrush)polyline[activechan].Stroke);
                    if (x < 10)
                    {
                        info.tb1.Text = "EQ " + (x + 1).ToString();
                        if (this.globaldevicedata.mastereqarray[this.activechan, x].eq.freq < 1000.0f)
                        {
                            info.tb2.Text = this.globaldevicedata.mastereqarray[this.activechan, x].eq.freq.ToString("F01", CultureInfo.InvariantCulture) + " Hz\n";
                        }
                        else
                        {
                            info.tb2.Text = (this.globaldevicedata.mastereqarray[this.activechan, x].eq.freq / 1000.0f).ToString("F01", CultureInfo.InvariantCulture) + " kHz\n";
                        }
                        if (this.globaldevicedata.mastereqarray[this.activechan, x].eq.type == DSP.FILTERTYPES.LOPASS ||
                          this.globaldevicedata.mastereqarray[this.activechan, x].eq.type == DSP.FILTERTYPES.HIPASS)
                        {
                            if (this.globaldevicedata.mastereqarray[this.activechan, x].eq.slope == DSP.SLOPE_TYPES.SIX_DB_SLOPE)
                            {
                                info.tb2.Text += "6 dB/Oct";
                            }
                            else info.tb2.Text += "12 dB/Oct\n" +
                                this.globaldevicedata.mastereqarray[this.activechan, x].eq.quality.ToString("F01", CultureInfo.InvariantCulture);
                        }
                        else
                        {
                            info.tb2.Text += this.globaldevicedata.mastereqarray[this.activechan, x].eq.gain.ToString("F01", CultureInfo.InvariantCulture) + "dB";
                        }
                    }
                    else
                    {
                        cc = (x - 10) / 2;
                        cc0 = (x - 10) % 2;
                        // Asymmetric handles are labelled by band: points 10 and 11 both show EQ
                        // 11, and points 12 and 13 show EQ 12.
                        info.tb1.Text = "EQ " + (10 + cc + 1).ToString();
                        f = (cc0 == 0) ? this.globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.freq1 :
                          this.globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.freq2;
                        q = (cc0 == 0) ? this.globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.quality1 :
                          this.globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.quality1;
                        if (f < 1000.0f)
                        {
                            info.tb2.Text = f.ToString("F01", CultureInfo.InvariantCulture) + " Hz\n";
                        }
                        else
                        {
                            info.tb2.Text = (f / 1000.0f).ToString("F01", CultureInfo.InvariantCulture) + " kHz\n";
                        }
                        if (this.globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.type == DSP.FILTERTYPES.LOPASS ||
                          this.globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.type == DSP.FILTERTYPES.HIPASS)
                        {
                            if (this.globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.slope == DSP.SLOPE_TYPES.SIX_DB_SLOPE)
                            {
                                info.tb2.Text += "6 dB/Oct";
                            }
                            else info.tb2.Text += "12 dB/Oct\n" + q.ToString("F01", CultureInfo.InvariantCulture);
                        }
                        else
                        {
                            info.tb2.Text += this.globaldevicedata.asymmetriceqarray[this.activechan, cc].eq.gain.ToString("F01", CultureInfo.InvariantCulture) + "dB";
                        }
                    }
                    break;
                case DATATYPE.CHANNELEQ:
                    info.tb1.Foreground = ((SolidColorBrush)polyline[activechan].Stroke);
                    info.tb1.Text = "EQ " + (x + 1).ToString();
                    if (this.globaldevicedata.channeleqarray[this.activechan, x].eq.freq < 1000.0f)
                    {
                        info.tb2.Text = this.globaldevicedata.channeleqarray[this.activechan, x].eq.freq.ToString("F01", CultureInfo.InvariantCulture) + " Hz\n";
                    }
                    else
                    {
                        info.tb2.Text = (this.globaldevicedata.channeleqarray[this.activechan, x].eq.freq / 1000.0f).ToString("F01", CultureInfo.InvariantCulture) + " kHz\n";
                    }
                    if (this.globaldevicedata.channeleqarray[this.activechan, x].eq.type == DSP.FILTERTYPES.LOPASS ||
                      this.globaldevicedata.channeleqarray[this.activechan, x].eq.type == DSP.FILTERTYPES.HIPASS)
                    {
                        if (this.globaldevicedata.channeleqarray[this.activechan, x].eq.slope == DSP.SLOPE_TYPES.SIX_DB_SLOPE)
                        {
                            info.tb2.Text += "6 dB/Oct";
                        }
                        else info.tb2.Text += "12 dB/Oct\n" +
                            this.globaldevicedata.channeleqarray[this.activechan, x].eq.quality.ToString("F01", CultureInfo.InvariantCulture);
                    }
                    else
                    {
                        info.tb2.Text += this.globaldevicedata.channeleqarray[this.activechan, x].eq.gain.ToString("F01", CultureInfo.InvariantCulture) + "dB";
                    }
                    break;
                case DATATYPE.LINEARRAYEQ:
                    info.tb1.Foreground = ((SolidColorBrush)polyline[activechan].Stroke);
                    info.tb1.Text = "EQ " + (x + 1).ToString();
                    if (this.globaldevicedata.linearrayeqarray[this.activechan, x].eq.freq < 1000.0f)
                    {
                        info.tb2.Text = this.globaldevicedata.linearrayeqarray[this.activechan, x].eq.freq.ToString("F01", CultureInfo.InvariantCulture) + " Hz\n";
                    }
                    else
                    {
                        info.tb2.Text = (this.globaldevicedata.linearrayeqarray[this.activechan, x].eq.freq / 1000.0f).ToString("F01", CultureInfo.InvariantCulture) + " kHz\n";
                    }
                    if (this.globaldevicedata.linearrayeqarray[this.activechan, x].eq.type == DSP.FILTERTYPES.LOPASS ||
                      this.globaldevicedata.linearrayeqarray[this.activechan, x].eq.type == DSP.FILTERTYPES.HIPASS)
                    {
                        if (this.globaldevicedata.linearrayeqarray[this.activechan, x].eq.slope == DSP.SLOPE_TYPES.SIX_DB_SLOPE)
                        {
                            info.tb2.Text += "6 dB/Oct";
                        }
                        else info.tb2.Text += "12 dB/Oct\n" +
                            this.globaldevicedata.linearrayeqarray[this.activechan, x].eq.quality.ToString("F01", CultureInfo.InvariantCulture);
                    }
                    else
                    {
                        info.tb2.Text += this.globaldevicedata.linearrayeqarray[this.activechan, x].eq.gain.ToString("F01", CultureInfo.InvariantCulture) + "dB";
                    }

                    break;
                case DATATYPE.GRAPHICEQ:
                    info.tb1.Foreground = ((SolidColorBrush)polyline[activechan].Stroke);
                    info.tb1.Text = "EQ " + (x + 1).ToString();
                    if (this.globaldevicedata.graphicseqarray[this.activechan, x].eq.freq < 1000.0f)
                    {
                        info.tb2.Text = this.globaldevicedata.graphicseqarray[this.activechan, x].eq.freq.ToString("F01", CultureInfo.InvariantCulture) + " Hz\n";
                    }
                    else
                    {
                        info.tb2.Text = (this.globaldevicedata.graphicseqarray[this.activechan, x].eq.freq / 1000.0f).ToString("F01", CultureInfo.InvariantCulture) + " kHz\n";
                    }
                    info.tb2.Text += this.globaldevicedata.graphicseqarray[this.activechan, x].eq.gain.ToString("F01", CultureInfo.InvariantCulture) + "dB";
                    break;
                case DATATYPE.MXOVER:
                    // Handle 0 is the high-pass and handle 1 the low-pass, matching
                    // UpdateFilterPoints.
                    string zs = "HIPASS";
                    if (x == 1) { zs = "LOPASS"; }
                    info.tb1.Foreground = ((SolidColorBrush)polyline[activechan].Stroke);
                    info.tb1.Text = zs;
                    fv = this.globaldevicedata.xoverarray[this.activechan].xoverex.xover.hipass.freq;
                    if (x == 1) { fv = this.globaldevicedata.xoverarray[this.activechan].xoverex.xover.lopass.freq; }
                    if (fv < 1000.0f)
                    {
                        info.tb2.Text = fv.ToString("F01", CultureInfo.InvariantCulture) + " Hz";

                    }
                    else
                    {
                        info.tb2.Text = (fv / 1000.0f).ToString("F01", CultureInfo.InvariantCulture) + " kHz";
                    }
                    break;
                case DATATYPE.FIRHEADER:
                    string zs2 = "HIPASS";
                    if (x == 1) { zs2 = "LOPASS"; }
                    info.tb1.Foreground = ((SolidColorBrush)polyline[activechan].Stroke);
                    info.tb1.Text = zs2;
                    fv = this.globaldevicedata.firparameter[this.activechan].header.fhp;
                    if (x == 1) { fv = this.globaldevicedata.firparameter[this.activechan].header.flp; }
                    if (fv < 1000.0f)
                    {
                        info.tb2.Text = fv.ToString("F01", CultureInfo.InvariantCulture) + " Hz";

                    }
                    else
                    {
                        info.tb2.Text = (fv / 1000.0f).ToString("F01", CultureInfo.InvariantCulture) + " kHz";
                    }
                    break;
                case DATATYPE.LINEARRAYDELAY:
                    break;
                case DATATYPE.MASTERDELAY:
                    break;
                case DATATYPE.OUTPUTDELAY:
                    break;
                case DATATYPE.MDYNAMICS:
                    break;


            }
        }

        #endregion
        #endregion


        #region ::::: EVENTS :::::

        /// <summary>
        /// CLR event wrapper around the routed BodeplotEvent, so handlers can be attached through
        /// an ordinary event.
        /// </summary>
        public event RoutedEventHandler Parameter
        {
            add { AddHandler(BodeplotEvent, value); }
            remove { RemoveHandler(BodeplotEvent, value); }
        }

        public class BodeplotParameterEventArgs : RoutedEventArgs
        {
            public BodeplotParameterEventArgs(RoutedEvent e)
                : base(e)
            {

            }
        }

        /// <summary>
        /// Raises BodeplotEvent from this control; it bubbles up the element tree.
        /// </summary>
        void RaiseEvent()
        {
            BodeplotParameterEventArgs args = new BodeplotParameterEventArgs(Bodeplot.BodeplotEvent);
            base.RaiseEvent(args);
        }
        #endregion

        /// <summary>
        /// Shows delaytemp rounded to whole degrees, in °C for the first unit entry and in °F
        /// otherwise: 20 °C shows as 68 °F.
        /// </summary>
        public void SetTempValue()
        {
            if (tempunit.SelectedIndex == 0)
            {
                ((TextBox)this.tempvalue).Text = Math.Round(globaldevicedata.delaytemp, 0) + " °C";
            }
            else
            {
                ((TextBox)this.tempvalue).Text = Math.Round(globaldevicedata.delaytemp * 1.8 + 32, 0) + " °F";
            }
        }

        /// <summary>
        /// Refreshes the delay display with events switched off: it selects channel 0's crossover
        /// delay unit in the combo and passes the crossover settings of the xover window's current
        /// channel to that window's first control.
        /// </summary>
        public void SetAllDelays()
        {
            this.enable_events = false;
            selectEntry(globaldevicedata.xoverarray[0].xoverex.delay.unit);

            this.globaldevicedata.mainwindow.xoverwindow.xovercontrols[0].SetParameter(
              ref globaldevicedata.xoverarray[this.globaldevicedata.mainwindow.xoverwindow.Channel].xoverex);
            this.enable_events = true;
        }

        #region :::::: TEMP SETTINGS ::::::
        /// <summary>
        /// Keeps every channel's crossover delay at the same time when the unit or the temperature
        /// changes. The stored value is turned into milliseconds using oldtemp, then back into the
        /// unit selected in the combo using the current delaytemp. An unknown combo entry leaves MS
        /// as the unit.
        /// </summary>
        private void UpdateDelayParameter(float oldtemp)
        {
            DSP.DELAYUNIT tempunit = DSP.DELAYUNIT.MS;
            this.convertEntryToDelayUnit(ref tempunit);
            for (int i = 0; i < globaldevicedata.nrofchannels; i++)
            {
                if (globaldevicedata.xoverarray[i] != null)
                {
                    float totalms = DSP.Delay.DelayInMS(globaldevicedata.xoverarray[i].xoverex.delay.delayvalue,
                      globaldevicedata.xoverarray[i].xoverex.delay.unit, oldtemp);
                    globaldevicedata.xoverarray[i].xoverex.delay.unit = tempunit;
                    // DelayInUnit takes seconds, hence the division by 1000.
                    globaldevicedata.xoverarray[i].xoverex.delay.delayvalue = DSP.Delay.DelayInUnit(
                      totalms / 1000.0f, tempunit, globaldevicedata.delaytemp);
                }
            }
        }

        #region ##### WRITE PARAMETER TO DSP #####
        private void WriteAllDelays()
        {
            for (int c = 0; c < globaldevicedata.nrofchannels; c++)
            {
            }
        }

        /// <summary>
        /// Marks a float write of delaytemp. The value goes in as Int32 bits to the memory lParam
        /// points to and is read back from there, so delaytemp and the display end up holding what
        /// that memory contains; the delays are then refreshed.
        /// </summary>
        private void WriteDelayTemp()
        {
            this.globaldevicedata.mr.request = REQUESTTYPE.WRITE;
            this.globaldevicedata.mr.type = MDATATYPE.TYPE_FLOAT;
            this.globaldevicedata.mr.idc = this.globaldevicedata.delaytempID;
            SingleInt32Union u = new SingleInt32Union();
            u.fval = this.globaldevicedata.delaytemp;
            Marshal.WriteInt32(this.globaldevicedata.mr.lParam, u.ival);
            u.ival = Marshal.ReadInt32(this.globaldevicedata.mr.lParam);
            this.globaldevicedata.delaytemp = u.fval;
            temp(u.fval);
            this.SetAllDelays();
        }
        #endregion
        #endregion
        #region :::::: DELAY UNIT / TEMP UNIT CHANGE ::::::
        /// <summary>
        /// A new delay unit converts every channel's crossover delay at the current temperature,
        /// then refreshes the display.
        /// </summary>
        private void delayunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (this.enable_events == true)
            {
                this.UpdateDelayParameter(globaldevicedata.delaytemp);
                this.SetAllDelays();
                this.WriteAllDelays();
            }
        }

        /// <summary>
        /// Only the displayed temperature unit changes; the stored value stays in °C.
        /// </summary>
        private void tempunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (this.enable_events == true)
            {
                SetTempValue();
            }
        }
        #endregion
        #region :::::: TEMP BOX :::::
        /// <summary>
        /// Extracts a number from the displayed text. Digits, '.', '-' and ',' (turned into '.')
        /// are kept, spaces are skipped, and the first other character ends the scan. "21.5 °C"
        /// yields 21.5 and "-3,5 °F" yields -3.5; text without a parsable number returns false.
        /// </summary>
        private bool GetTempFromString(ref string s, out float fval)
        {
            fval = 0.0f;
            string s2 = "";
            char[] c = s.ToCharArray();
            for (int i = 0; i < c.Length; i++)
            {
                if ((c[i] >= '0' && c[i] <= '9') || (c[i] == '.' || c[i] == ',' || c[i] == '-'))
                {
                    if (c[i] == ',')
                    {
                        s2 = s2 + '.';
                    }
                    else
                    {
                        s2 = s2 + c[i];
                    }
                }
                else if (c[i] != ' ')
                {
                    break;
                }
            }
            return (float.TryParse(s2, NumberStyles.Float, CultureInfo.InvariantCulture, out fval));
        }

        /// <summary>
        /// Stores a temperature in °C and shows it again in the selected unit.
        /// </summary>
        public void temp(float val)
        {
            this.globaldevicedata.delaytemp = val;
            this.SetTempValue();
        }

        /// <summary>
        /// Steps the displayed temperature down by one, converts °F back to °C, clamps to -20..60
        /// °C and applies it, converting the delays from the old temperature and sending the new
        /// value. For example, 68 °F becomes 67 °F, stored as about 19.44 °C. Unparsable text just
        /// shows the current value again.
        /// </summary>
        private void tempvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = ((TextBox)this.tempvalue).Text;
            if (GetTempFromString(ref s, out fval))
            {
                fval--;
                // The conversion happens after the step, so each step is one degree of whichever
                // scale is displayed.
                if (this.tempunit.SelectedIndex == 1) fval = (fval - 32) * 5.0f / 9.0f;
                if (fval < -20) fval = -20;
                else if (fval > 60) fval = 60;

                float oldtemp = this.globaldevicedata.delaytemp;
                temp(fval);
                this.UpdateDelayParameter(oldtemp);
                this.SetAllDelays();
                this.WriteAllDelays();
                WriteDelayTemp();
            }
            else
            {
                temp(this.globaldevicedata.delaytemp);
            }
        }

        /// <summary>
        /// Same as ValueDown but one step up; a value already at 60 °C stays at 60 after clamping.
        /// </summary>
        private void tempvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = ((TextBox)this.tempvalue).Text;
            if (GetTempFromString(ref s, out fval))
            {
                fval++;
                if (this.tempunit.SelectedIndex == 1) fval = (fval - 32) * 5.0f / 9.0f;
                if (fval < -20) fval = -20;
                else if (fval > 60) fval = 60;

                float oldtemp = this.globaldevicedata.delaytemp;
                temp(fval);
                this.UpdateDelayParameter(oldtemp);
                this.SetAllDelays();
                this.WriteAllDelays();
                WriteDelayTemp();
            }
            else
            {
                temp(this.globaldevicedata.delaytemp);
            }
        }

        /// <summary>
        /// Applies a typed value in the same way, without stepping; a typed 100 °C is stored as 60.
        /// </summary>
        private void tempvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = ((TextBox)this.tempvalue).Text;
            if (GetTempFromString(ref s, out fval))
            {
                if (this.tempunit.SelectedIndex == 1) fval = (fval - 32) * 5.0f / 9.0f;
                if (fval < -20) fval = -20;
                else if (fval > 60) fval = 60;

                float oldtemp = this.globaldevicedata.delaytemp;
                temp(fval);
                this.UpdateDelayParameter(oldtemp);
                this.SetAllDelays();
                this.WriteAllDelays();
                WriteDelayTemp();
            }
            else
            {
                temp(this.globaldevicedata.delaytemp);
            }
        }

        /// <summary>
        /// Discards the edit by showing the stored temperature again.
        /// </summary>
        private void tempvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            temp(this.globaldevicedata.delaytemp);
        }
        #endregion
    }
}
