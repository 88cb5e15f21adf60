using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Effects;
using System.Windows.Shapes;
using DSP;

namespace DSPControllerUI
        {
#if !DIAGRAM_ONLY // plug-ins whose dynamics controls raise 011's event data (DynamicsControl.xaml.cs) take only the diagram from this file
        public class DynamicsParameterEventArgs : RoutedEventArgs
                {
                public MLIMITER limiter;

                public DynamicsParameterEventArgs(RoutedEvent e)
                        :base(e)
                        {
                        }
                }

        public class DynamicsAmplifierEventArgs : RoutedEventArgs
                {
                public string amplifier;

                public DynamicsAmplifierEventArgs(RoutedEvent e)
                        :
                        base(e)
                        {
                        }
                }
#endif

        /// <summary>
        /// Interaction logic for DynamicDiagramControl.xaml
        /// </summary>
        public partial class DynamicDiagramControl : UserControl
                {
                #region private definitions
                public delegate int DiagramNotifier(NotifyInfo ni);
                public static RoutedEvent ParameterEvent = EventManager.RegisterRoutedEvent("Parameter", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(DynamicDiagramControl));
                public static RoutedEvent MouseOverFilterEvent = EventManager.RegisterRoutedEvent("MouseOverFilter", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(DynamicDiagramControl));
                public enum NOFIFYINFO { HIGHLIGHT, TOOLTIP, DND, CHANNELCHANGED, FREQGAIN, QUALITY };

                public struct NotifyInfo
                        {
                        public NOFIFYINFO ni;//identifier of the notification
                        public string tooltip;
                        public int filterpoint;
                        public int activechan;
                        public bool b;//boolean value
                        public float dspthreshold;
                        }

                /// <summary>
                /// Holds one line per channel and is indexed by the channel number, so activechan
                /// and prevchan must stay below its length.
                /// </summary>
                private Polyline[] polyline = new Polyline[1];
                #endregion

                #region global variables
                public DEVICE globaldevicedata;
                public DiagramNotifier DiagramNotify;
                #endregion

                #region private variables
                private int activechan = 0;
                private int prevchan = -1;// unknow state

                // drag support
                private Point dragpoint;
                private Point dragvalue;

                // limiter
                private float dspthreshold;//-19 to +21 db

                // notify
                private NotifyInfo ni = new NotifyInfo();
                #endregion


                #region User Control Constructor
                public DynamicDiagramControl()
                        {
                        InitializeComponent();

                        // assign the references
                        polyline[0] = p01;

                        Point p = new Point();
                        // polyline 0
                        p.X = 0; p.Y = -170 / 2;
                        polyline[0].Points.Add(p);
                        p.X = (170 + 1) / 2; p.Y = 0;
                        polyline[0].Points.Add(p);
                        p.X = 169;
                        p.Y = 170 / 2;
                        polyline[0].Points.Add(p);
                        }
                #endregion

                #region User Control Events
                public event RoutedEventHandler Parameter
                        {
                        add
                                {
                                AddHandler(ParameterEvent, value);
                                }
                        remove
                                {
                                RemoveHandler(ParameterEvent, value);
                                }
                        }

                // limiter threshold parameters
                private void RaiseParameterEvent(float val)
                        {
                        DynamicDiagramParameterEventArgs paramargs = new DynamicDiagramParameterEventArgs(ParameterEvent);

                        paramargs.lim = val;
                        RaiseEvent(paramargs);
                        }

                public event RoutedEventHandler MouseOverFilter
                        {
                        add
                                {
                                AddHandler(MouseOverFilterEvent, value);
                                }
                        remove
                                {
                                RemoveHandler(MouseOverFilterEvent, value);
                                }
                        }



                private void RaiseMouseOverFilterEvent(bool val)
                        {
                        DynamicDiagramMouseOverFilterEventArgs filterargs = new DynamicDiagramMouseOverFilterEventArgs(MouseOverFilterEvent);

                        filterargs.mouseover = val;
                        RaiseEvent(filterargs);
                        }
                #endregion

                #region public methods
                private void BringLimiterToForeground(int c)
                        {
                        // create a brush with equivalent color
                        SolidColorBrush scb = new SolidColorBrush(MainDSP.GetChannelColor(c));

                        // prevchan starts at -1, so on the first call there is no earlier line to
                        // dim.
                        if (prevchan > -1) // check if previous channel was not in unknown state
                                {
                                Panel.SetZIndex(polyline[prevchan], 1);
                                polyline[prevchan].StrokeThickness = 1;
                                }
                        // The channel stored as active before this call becomes the previous one;
                        // the ActiveChannel setter has already set activechan to c, so both end up
                        // equal when called from there.
                        prevchan = activechan;
                        activechan = c;
                        // The active line is drawn above the others and thicker, and the knob
                        // takes its channel colour.
                        Panel.SetZIndex(polyline[activechan], 2);
                        polyline[activechan].StrokeThickness = 2;

                        e1.Stroke = scb;

                        if (globaldevicedata != null)
                                {
                                // The shown threshold is the limiter threshold minus the channel's
                                // amplifier gain, so the curve is drawn relative to the amplifier
                                // gain.
                                dspthreshold =globaldevicedata.dynamicsarray[activechan].limiter.threshold - globaldevicedata.amplifiergain[c];
                                }

                        MoveFilterPoint();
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

                public void SetLimiterPoint(int c, float fval)
                        {
                        if (globaldevicedata == null) 
                                return;

                        // Stores the value relative to the amplifier gain of channel c, the same
                        // way BringLimiterToForeground does.
                        dspthreshold = fval - globaldevicedata.amplifiergain[c];

                        UpdatePolyLine(c, diagram.ActualWidth, diagram.ActualHeight);
                        MoveFilterPoint();
                        }

                private void UpdatePolyLine(int c, double w, double h)
                        {
                        if (globaldevicedata == null) return;

                        double temp;
                        float fTemp = dspthreshold;

                        // Maps dspthreshold linearly from the -19..+21 dB range onto a y offset
                        // centred on zero, for example with h = 170 a threshold of +1 dB gives ((1
                        // + 19) / 40) * 170 - 85 = 0, and -19 dB gives -85.
                        temp = ((fTemp + 19f) / (21f + 19f)) * h - (h / 2);//convert to graph y point
                        // The lower test compares against -(h/2 + 1) but assigns -(h/2) + 1, so
                        // values between those two bounds pass through unchanged.
                        if (temp < (-(h / 2 + 1))) temp = -(h / 2) + 1; else if (temp > (h / 2 - 1)) temp = (h / 2 - 1);                        

                        // Point is a struct, so it is copied out, changed and written back;
                        // editing Points[2].Y in place would not touch the collection.
                        Point p = polyline[c].Points[2];
                        p.Y = temp;
                        polyline[c].Points[2] = p;

                        // Uses the same -19..+21 dB fraction along the width, so the knob moves
                        // diagonally, for example with w = 170 a threshold of +1 dB gives x = 85.
                        temp = (fTemp + 19f) / (21f + 19f) * w;//convert to graph x point
                        if (temp < 1) temp = 1;
                        else if (temp > (w - 1)) temp = w - 1;
                        p.X = temp;
                        // p still carries the y just written to Points[2], so the knob point takes
                        // that y together with the new x.
                        polyline[c].Points[1] = p;
                        }

                private void MoveFilterPoint() // updates the position of the knob point on diagram
                        {
                        if (globaldevicedata == null) return;

                        // The knob is hidden while the limiter of the active channel is bypassed,
                        // which also removes it as a drag target.
                        if (globaldevicedata.dynamicsarray[activechan].limiter.bypass == true)
                                e1.Visibility = System.Windows.Visibility.Hidden;
                        else
                                {
                            
                                e1.Visibility = System.Windows.Visibility.Visible;

                                // The knob ellipse is 8 x 8 yet is offset by only 4, so its top
                                // left corner sits 4 pixels up and left of the curve point.
                                Canvas.SetTop(e1, polyline[activechan].Points[1].Y - 4);
                                Canvas.SetLeft(e1, polyline[activechan].Points[1].X - 4);
                                }
                        }
                #endregion

                #region control event handlers
                private void diagram_Loaded(object sender, RoutedEventArgs e)
                        {
                        // Runs after layout, so ActualWidth and ActualHeight hold real sizes; in
                        // the constructor they are still zero.
                        for (int i = 0; i < 1; i++)
                                UpdatePolyLine(i, diagram.ActualWidth, diagram.ActualHeight);
                        MoveFilterPoint();
                        }

                private void diagram_IsMouseDirectlyOverChanged(object sender, DependencyPropertyChangedEventArgs e)
                        {
                        // The drop shadow highlight is added only on Windows NT 6 or later.
                        Boolean osVersionGreaterThanOrEqualToVista =
                               (Environment.OSVersion.Platform == PlatformID.Win32NT &&
                               Environment.OSVersion.Version.Major >= 6);

                        if ((bool)e.NewValue)
                                {
                                if (osVersionGreaterThanOrEqualToVista)
                                        {
                                        AddEffect();
                                        }

                                // notify
                                ni.ni = NOFIFYINFO.HIGHLIGHT;
                                ni.filterpoint = activechan;
                                ni.b = (bool)e.NewValue;

                                SendNotify();
                                }
                        else
                                {
                                // While a drag holds capture the highlight stays on even after the
                                // pointer leaves the knob; MouseButtonUp removes it.
                                if (diagram.IsMouseCaptured == false)
                                        RemoveHilite();
                                }

                        }

                /// <summary>
                /// DiagramNotify may be null while no host is attached, and its return value is
                /// ignored.
                /// </summary>
                private int SendNotify()
                        {
                        if (DiagramNotify != null)
                                DiagramNotify(ni);

                        return 0;
                        }

                private void diagram_MouseMove(object sender, MouseEventArgs e)
                        {
                        Canvas c = sender as Canvas;
                        Point p = e.GetPosition(c);
                        Vector v = new Vector();
                        float fTemp;

                        if (diagram.IsMouseCaptured == true)
                                {
                                if (e.LeftButton == MouseButtonState.Pressed)
                                        {
                                        v.Y = p.Y - dragpoint.Y;
                                        v.X = p.X - dragpoint.X;

                                        if (v.Y != 0 || v.X != 0)
                                                {
                                                // 40 matches the 40 dB span of the curve, so
                                                // dragging the full height of 170 changes the
                                                // threshold by 40 dB, for example a 17 pixel drag
                                                // adds 4 dB to the value held at the start of the
                                                // drag.
                                                fTemp = (float)((40 * v.Y / diagram.Height) + dragvalue.Y);
                                                // The drag result is kept within -9..+21 dB, a
                                                // narrower floor than the -19 dB the curve can draw.
                                                if (fTemp > 21f) fTemp = 21f; else if (fTemp < -9f) fTemp = -9f;

                                                dspthreshold = fTemp;

                                                // Width and Height are used here instead of
                                                // ActualWidth and ActualHeight, which gives the same
                                                // geometry only while the canvas keeps its fixed 170
                                                // x 170 size.
                                                UpdatePolyLine(activechan, diagram.Width, diagram.Height);
                                                MoveFilterPoint();

                                                // notify
                                                ni.ni = NOFIFYINFO.FREQGAIN;
                                                ni.dspthreshold = dspthreshold;

                                                SendNotify();
                                                }
                                        }
                                }
                        else
                                {
                                // The first move with the left button held starts a drag,
                                // recording the pointer and the threshold as the base for later
                                // offsets; capture keeps move events arriving even once the
                                // pointer leaves the canvas.
                                if (e.LeftButton == MouseButtonState.Pressed)
                                        {
                                        dragpoint.Y = p.Y;
                                        dragpoint.X = p.X;
                                        dragvalue.Y = dspthreshold;
                                        diagram.CaptureMouse();

                                        Cursor = Cursors.Hand;
                                        }
                                }
                        }

                /// <summary>
                /// Releasing capture ends the drag, so the next move with the button held starts a
                /// new one from the current threshold.
                /// </summary>
                private void MouseButtonUp()
                        {
                        if (diagram.IsMouseCaptured == true)
                                {
                                Cursor = Cursors.Arrow;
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
                        DropShadowEffect bf = new DropShadowEffect();
                        bf.Color = Colors.White;
                        bf.ShadowDepth = 0;
                        bf.BlurRadius = 8;
                        polyline[activechan].Effect = bf;
                        }

                private void RemoveEffect()
                        {
                        polyline[activechan].Effect = null;
                        }
                private void RemoveHilite()
                        {
                        Boolean osVersionGreaterThanOrEqualToVista =
                                (Environment.OSVersion.Platform == PlatformID.Win32NT &&
                                Environment.OSVersion.Version.Major >= 6);
                        if (osVersionGreaterThanOrEqualToVista == true)
                                {
                                // Clears the bitmap effect if one is set, otherwise the drop
                                // shadow effect from AddEffect.
                                if (polyline[activechan].BitmapEffect == null)
                                        {
                                        RemoveEffect();
                                        }
                                else
                                        {
                                        polyline[activechan].BitmapEffect = null;
                                        }
                                }

                        // just notify
                        ni.ni = NOFIFYINFO.HIGHLIGHT;
                        ni.b = false;
                        SendNotify();
                        }
                #endregion
                }

        public class DynamicDiagramParameterEventArgs : RoutedEventArgs
                {
                 public float lim;

                public DynamicDiagramParameterEventArgs(RoutedEvent e)
                        :base(e)
                        {
                        }
                }

        public class DynamicDiagramMouseOverFilterEventArgs : RoutedEventArgs
                {
                public bool mouseover;

                public DynamicDiagramMouseOverFilterEventArgs(RoutedEvent e)
                        :base(e)
                        {
                        }
                }
        }
