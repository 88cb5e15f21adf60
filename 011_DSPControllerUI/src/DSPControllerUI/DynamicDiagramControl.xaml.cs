/*
 * Draws one limiter transfer curve as a three-point polyline on a canvas and lets the user drag
 * its knee vertically to set a threshold. A threshold in dB is turned into a peak voltage and
 * placed on a logarithmic axis between MINVALUE and MAXVALUE; the drag handler inverts that
 * mapping. SetLimiterPoint and the drag both reposition the knee through UpdatePolyLine, then move
 * the marker e1 through MoveFilterPoint, which reads the bypass flag from globaldevicedata.
 * Notifications go out through the DiagramNotify callback, and ActiveChannel raises the chosen
 * curve and recolors the gain-reduction labels.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;

namespace DSPControllerUI
{
    public partial class DynamicDiagramControl : UserControl
    {
        /// <summary>
        /// Lower end of the logarithmic voltage axis; with MAXVALUE it spans two decades, so
        /// log10(MAXVALUE) minus log10(MINVALUE) is 2.
        /// </summary>
        private const int MINVALUE = 5;
        private const int MAXVALUE = 500;

        /// <summary>
        /// Read by MoveFilterPoint and setNrOfChannels; while it is null the marker is never moved.
        /// </summary>
        public DEVICE globaldevicedata = null;

        public enum NOFIFYINFO { HIGHLIGHT, TOOLTIP, DND, CHANNELCHANGED, FREQGAIN, QUALITY }
        /// <summary>
        /// Payload for DiagramNotify; ni selects the kind, HIGHLIGHT uses filterpoint and b,
        /// FREQGAIN uses threshold.
        /// </summary>
        public struct NotifyInfo
        {
            public NOFIFYINFO ni; public string tooltip; public int filterpoint; public int activechan;
            public bool b;
            public float threshold;
        }

        public delegate int DiagramNotifier(NotifyInfo ni);
        
        public DiagramNotifier DiagramNotify = null;

        /// <summary>
        /// One instance reused for every notification, so fields not set for a given kind keep the
        /// values of the previous notification.
        /// </summary>
        private NotifyInfo ni = new NotifyInfo();

        int activechan = 0;

        /// <summary>
        /// Pointer position at drag start; a later move yields a new threshold only when its Y
        /// differs from this.
        /// </summary>
        private Point dragpoint;
        private Point dragvalue;

        // Create a collection of polylines to draw the limiter curves
        private Polyline[] polyline = new Polyline[1];

        public DynamicDiagramControl()
        {
            InitializeComponent();

            // p01 from the XAML fills the only slot, so any channel index other than 0 is out of
            // range for polyline.
            polyline[0] = p01;

            // Points[1] is the knee that UpdatePolyLine moves and MoveFilterPoint follows;
            // Points[2] is the end whose Y follows the knee.
            Point p = new Point();

            // Add all the points to the preset polyline
            for (int i = 0; i < 1; i++)
            {
                if (polyline[i] != null)
                {
                    p.X = 0;
                    p.Y = 169;

                    polyline[i].Points.Add(p);
                    p.X = 85;
                    p.Y = 85;
                    polyline[i].Points.Add(p);

                    p.X = 169;
                    p.Y = 0;

                    polyline[i].Points.Add(p);
                }
            }
        }

        /// <summary>
        /// Channel whose curve is drawn raised; -1 until the first selection, so nothing is demoted
        /// then.
        /// </summary>
        int prevchan = -1;

        float voltagepeak = 500.0f;
        #region ParameterEvent

        // Create a custom routed event by first registering a RoutedEventID 
        // This event uses the bubbling routing strategy 
        public static RoutedEvent ParameterEvent = EventManager.RegisterRoutedEvent(
            "Parameter", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(DynamicDiagramControl));

        // Provide CLR accessors for the event
        public event RoutedEventHandler Parameter
        {
            add { AddHandler(ParameterEvent, value); }
            remove { RemoveHandler(ParameterEvent, value); }
        }

        // This method raises the Parameter event
        void RaiseParameterEvent(float val)
        {
            DynamicDiagramParameterEventArgs newEventArgs = new DynamicDiagramParameterEventArgs(DynamicDiagramControl.ParameterEvent);
            newEventArgs.lim = val;
            RaiseEvent(newEventArgs);
        }

        #endregion

        #region MouseOverFilterEvent

        // Create a custom routed event by first registering a RoutedEventID 
        // This event uses the bubbling routing strategy 
        public static RoutedEvent MouseOverFilterEvent = EventManager.RegisterRoutedEvent(
            "MouseOverFilter", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(DynamicDiagramControl));

        // Provide CLR accessors for the event
        public event RoutedEventHandler MouseOverFilter
        {
            add { AddHandler(MouseOverFilterEvent, value); }
            remove { RemoveHandler(MouseOverFilterEvent, value); }
        }

        // This method raises the MouseOverFilter event
        void RaiseMouseOverFilterEvent(bool val)
        {
            DynamicDiagramMouseOverFilterEventArgs newEventArgs = new DynamicDiagramMouseOverFilterEventArgs(DynamicDiagramControl.MouseOverFilterEvent);
            newEventArgs.mouseover = val;
            RaiseEvent(newEventArgs);
        }

        #endregion



        private void BringLimiterToForeground(int c)
        {
            SolidColorBrush b = new SolidColorBrush(ALSALIX.Main.GetChannelColor(c));

            // Demotes the curve raised last time; afterwards prevchan holds the channel just
            // raised, so the next call demotes it.
            if (prevchan > -1)
            {
                Canvas.SetZIndex(polyline[prevchan], 1);
                polyline[prevchan].StrokeThickness = 1;
            }

            prevchan = activechan;
            activechan = c;
            Canvas.SetZIndex(polyline[activechan], 2);
            polyline[activechan].StrokeThickness = 2;
            e1.Stroke = b;

            MoveFilterPoint();

            // Channel 0 and indices beyond 7 keep DarkGreen.
            SolidColorBrush r = Brushes.DarkGreen;
            switch (c)
            {
                case 0: break;
                case 1: r = Brushes.Orange; break;
                case 2: r = Brushes.DarkRed; break;
                case 3: r = Brushes.Yellow; break;
                case 4: r = Brushes.Aqua; break;
                case 5: r = Brushes.DarkMagenta; break;
                case 6: r = Brushes.White; break;
                case 7: r = Brushes.DarkGray; break;

                default: break;
            }
            templimitergainreduction.Foreground = limitergainreduction.Foreground = r;
        }

        public int ActiveChannel
        {
            get
            {
                return activechan;
            }
            set
            {
                activechan = value;
                BringLimiterToForeground(value);
            }
        }

        public void setNrOfChannels()
        {
            // Hides curves at or above the device channel count, but the loop stops at the array
            // length of 1, so with one or more channels nothing is hidden.
            for (int i = globaldevicedata.nrofchannels; i < 1; i++)
                polyline[i].Visibility = System.Windows.Visibility.Hidden;
        }

        public void SetLimiterPoint(int c, float fval)
        {
            if (fval < 13.183066f)
                fval = 13.183066f;

            // dB to peak voltage using the 0.775 V dBu reference and the sqrt(2) sine peak factor;
            // 20 gives 1.414 × 10 × 0.775 ≈ 10.96.
            double x = System.Math.Sqrt(2.0) * System.Math.Pow(10.0, fval / 20.0) * 0.775;

            if (x < 0.01f)
                x = 0.01f;
            else if (x > 1000)
                x = 1000;

            // Fraction of the log axis from MINVALUE to MAXVALUE; for 10.96, (1.040 − 0.699) / 2 ≈
            // 0.170.
            double vv = (System.Math.Log10(x) - System.Math.Log10(MINVALUE)) / (System.Math.Log10(MAXVALUE) - System.Math.Log10(MINVALUE));

            UpdatePolyLine(c, vv);

            MoveFilterPoint();
        }


        private void UpdatePolyLine(int c, double v)
        {
            // v grows rightward and upward, so the knee rides the diagonal from bottom-left to
            // top-right.
            double xx = v * diagram.ActualWidth;
            double yy = (1.0 - v) * diagram.ActualHeight;

            // Point is a value type, so each changed copy is written back into Points; the end
            // keeps its X and takes the knee height, flattening the curve after the knee.
            Point p1 = polyline[c].Points[2];
            p1.Y = yy;
            polyline[c].Points[2] = p1;

            p1.X = xx;

            polyline[c].Points[1] = p1;
        }


        private void MoveFilterPoint()
        {
            if (globaldevicedata == null)
                return;

            if (globaldevicedata.dynamicsarray[activechan].limiter.bypass)
            {
                e1.Visibility = System.Windows.Visibility.Hidden;
                return;
            }
            e1.Visibility = System.Windows.Visibility.Visible;

            // Offsets the marker from the knee by 4 pixels on both axes, plus a further 115 off
            // the top.
            Canvas.SetTop(e1, polyline[activechan].Points[1].Y - 4 - 115);
            Canvas.SetLeft(e1, polyline[activechan].Points[1].X - 4);
        }

        private void diagram_Loaded(object sender, RoutedEventArgs e)
        {
        }

        private void diagram_IsMouseDirectlyOverChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // On entry the glow is added only on NT version 6 or later, then HIGHLIGHT reports the
            // active channel.
            if ((bool)e.NewValue == true)
            {
                bool vistaOrLater = ((Environment.OSVersion.Platform == PlatformID.Win32NT) && (Environment.OSVersion.Version.Major >= 6));
                if (vistaOrLater == true)
					AddEffect();

                ni.ni = NOFIFYINFO.HIGHLIGHT;
                ni.filterpoint = activechan;
                ni.b = (bool)e.NewValue;
                SendNotify();
            }
            else
            {
                // During a drag the highlight stays; MouseButtonUp removes it on release.
                if (!diagram.IsMouseCaptured)
                    RemoveHilite();
            }
        }

        private int SendNotify()
        {
            // The callback's return is discarded; 0 comes back whether or not a listener is set.
            if (DiagramNotify != null)
                DiagramNotify(ni);
            return 0;
        }


        private void diagram_MouseMove(object sender, MouseEventArgs e)
        {
            Canvas a = sender as Canvas;
            Point p = e.GetPosition(a);

            // A drag starts on the first move with the left button held, not on button down; later
            // captured moves set the threshold.
            if (diagram.IsMouseCaptured)
            {
                if (e.LeftButton == MouseButtonState.Pressed)
                {
                    double x = p.X;
                    if (x < 0)
                        x = 0;
                    else if (x > diagram.ActualWidth)
                        x = diagram.ActualWidth;

                    double y = p.Y;
                    if (y < 0)
                        y = 0;
                    else if (y > diagram.ActualWidth)
                        y = diagram.ActualHeight;

                    double dx = x - dragpoint.X;
                    double dy = y - dragpoint.Y;

                    if (dy != 0.0)
                    {
                        // Inverts SetLimiterPoint: at half height level is 0.5 × 2 + 0.699 =
                        // 1.699, voltage 50, threshold 20 × log10(50 / 1.096) ≈ 33.2 dB.
                        double level = diagram.ActualHeight - y;
                        level = level / diagram.ActualHeight;

                        double logspan = System.Math.Log10(MAXVALUE) - System.Math.Log10(MINVALUE);
                        level = level * logspan + System.Math.Log10(MINVALUE);
                        double voltage = System.Math.Pow(10.0, level);
                        double threshold = 20.0 * System.Math.Log10(voltage / (System.Math.Sqrt(2.0) * 0.775));

                        SetLimiterPoint(activechan, (float)threshold);
                        MoveFilterPoint();

                        ni.ni = NOFIFYINFO.FREQGAIN;
                        ni.threshold = (float)threshold;
                        SendNotify();
                    }
                }
            }
            else
            {
                if (e.LeftButton == MouseButtonState.Pressed)
                {
                    dragpoint.Y = p.Y;
                    dragpoint.X = p.X;
                    dragvalue.Y = voltagepeak;

                    // Capture keeps moves arriving after the pointer leaves the diagram and keeps
                    // the highlight alive.
                    diagram.CaptureMouse();
                    this.Cursor = Cursors.Hand;
                }
            }
        }

        private void MouseButtonUp()
        {
            if (diagram.IsMouseCaptured)
            {
                this.Cursor = Cursors.Arrow;
                diagram.ReleaseMouseCapture();

                RemoveHilite();
            }
        }

        private void diagram_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            MouseButtonUp();
        }

        private void AddEffect()
        {
            // Zero depth with an 8-pixel blur makes a white glow around the active curve.
            System.Windows.Media.Effects.DropShadowEffect e = new System.Windows.Media.Effects.DropShadowEffect();
            e.Color = Colors.White;
            e.ShadowDepth = 0.0;
            e.BlurRadius = 8.0;

            polyline[activechan].Effect = e;
        }

        private void RemoveEffect()
        {
            polyline[activechan].Effect = null;
        }



        private void RemoveHilite()
        {
            bool vistaOrLater = ((Environment.OSVersion.Platform == PlatformID.Win32NT) && (Environment.OSVersion.Version.Major >= 6));
            if (vistaOrLater == true)
            {
                // Clears the legacy BitmapEffect if present, otherwise the Effect set by
                // AddEffect.
                if (polyline[activechan].BitmapEffect == null)
                    RemoveEffect();
                else
                    polyline[activechan].BitmapEffect = null;
            }

            // Only kind and b change; filterpoint keeps the channel from the last HIGHLIGHT.
            ni.ni = NOFIFYINFO.HIGHLIGHT;
            ni.b = false;
            SendNotify();
        }

    }


    public class DynamicDiagramParameterEventArgs : RoutedEventArgs
    {
        public float lim;
        public DynamicDiagramParameterEventArgs(RoutedEvent e) : base(e) { }
    }

    public class DynamicDiagramMouseOverFilterEventArgs : RoutedEventArgs
    {
        public bool mouseover;
        public DynamicDiagramMouseOverFilterEventArgs(RoutedEvent e) : base(e) { }
    }
}
