using DSP;
using QuasaRel;
using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;
using System.Windows.Media;
using System.Windows.Media.Effects;
using System.Windows.Media.Imaging;
using System.Windows.Shapes;

namespace DSPControllerUI
{
    public class ChannelDelayWindow : UserControl, IComponentConnector
    {
        private float fDelayMax = 1000f;

        private Image[] speaker = new Image[6];

        private DelayControl[] delaycontrols = new DelayControl[6];

        private DragOperation drag = new DragOperation();

        public DEVICE globaldevicedata;

        private int fingerprint;

        public Bodeplot bodeplot;

        private bool enable_events;

        private string[] uri = new string[6];

        private string bypassimageuri = string.Format("pack://application:,,,/DSPControllerUI;component/images/{0}", "speakergray.png");

        internal Grid LayoutRoot;

        internal Canvas diagram;

        internal Line h0;

        internal Line h1;

        internal Line h2;

        internal Line h3;

        internal Line h4;

        internal Line h5;

        internal Line h6;

        internal Line v0;

        internal Line v27;

        internal Image SpeakerMagenta;

        internal Image SpeakerLightBlue;

        internal Image SpeakerYellow;

        internal Image SpeakerRed;

        internal Image SpeakerOrange;

        internal Image SpeakerGreen;

        internal LinAxis XAxis;

        internal ComboBox delayunit;

        internal UpDownControl tempvalue;

        internal ComboBox tempunit;

        internal Grid delaybank;

        internal DelayControl delay1;

        internal DelayControl delay2;

        internal DelayControl delay3;

        internal DelayControl delay4;

        internal DelayControl delay5;

        internal DelayControl delay6;

        private bool _contentLoaded;

        public ChannelDelayWindow()
        {
            InitializeComponent();
            drag.tag = -1;
            drag.chan = 0;
            delaycontrols[0] = delay1;
            delaycontrols[1] = delay2;
            delaycontrols[2] = delay3;
            delaycontrols[3] = delay4;
            delaycontrols[4] = delay5;
            delaycontrols[5] = delay6;
            speaker[0] = SpeakerGreen;
            speaker[1] = SpeakerOrange;
            speaker[2] = SpeakerRed;
            speaker[3] = SpeakerYellow;
            speaker[4] = SpeakerLightBlue;
            speaker[5] = SpeakerMagenta;
            uri[0] = string.Format("pack://application:,,,/DSPControllerUI;component/images/{0}", "speakergreen.png");
            uri[1] = string.Format("pack://application:,,,/DSPControllerUI;component/images/{0}", "speakerorange.png");
            uri[2] = string.Format("pack://application:,,,/DSPControllerUI;component/images/{0}", "speakerred.png");
            uri[3] = string.Format("pack://application:,,,/DSPControllerUI;component/images/{0}", "speakeryellow.png");
            uri[4] = string.Format("pack://application:,,,/DSPControllerUI;component/images/{0}", "speakerlightblue.png");
            uri[5] = string.Format("pack://application:,,,/DSPControllerUI;component/images/{0}", "speakermagenta.png");
            for (int i = 0; i < 6; i++)
            {
                speaker[i].Source = new BitmapImage(new Uri(uri[i]));
            }
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            delaycontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle");
            delaycontrols[1].channellabel.Style = (Style)FindResource("OrangeLabelStyle");
            delaycontrols[2].channellabel.Style = (Style)FindResource("RedLabelStyle");
            delaycontrols[3].channellabel.Style = (Style)FindResource("YellowLabelStyle");
            delaycontrols[4].channellabel.Style = (Style)FindResource("LightBlueLabelStyle");
            delaycontrols[5].channellabel.Style = (Style)FindResource("MagentaLabelStyle");
            enable_events = false;
            tempunit.SelectedIndex = 0;
            delayunit.SelectedIndex = 0;
            enable_events = true;
        }

        private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (globaldevicedata != null)
            {
                for (int i = 0; i < 6; i++)
                {
                    UpdateSpeakerPosition(i);
                    delaycontrols[i].SetParameter(ref globaldevicedata.channeldelay[i]);
                }
            }
        }

        private void diagram_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (globaldevicedata == null)
            {
                return;
            }
            if ((bool)e.NewValue && diagram.Width > 0.0)
            {
                for (int i = 0; i < 6; i++)
                {
                    UpdateSpeakerPosition(i);
                    delaycontrols[i].SetParameter(ref globaldevicedata.channeldelay[i]);
                }
            }
        }

        private void AddEffect()
        {
            DropShadowEffect effect = new DropShadowEffect();
            effect.Color = Colors.White;
            effect.ShadowDepth = 0.0;
            effect.BlurRadius = 6.0;
            speaker[drag.chan].Effect = effect;
        }

        private void RemoveEffect()
        {
            speaker[drag.chan].Effect = null;
        }

        private void diagram_IsMouseDirectlyOverChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            Image img = sender as Image;
            int n = int.Parse(img.Tag.ToString());
            bool vista = Environment.OSVersion.Platform == PlatformID.Win32NT && !(Environment.OSVersion.Version.Major < 6);
            if ((bool)e.NewValue)
            {
                Color fontcolor;
                switch (n)
                {
                    default:
                        fontcolor = System.Windows.Media.Color.FromRgb(255, 255, 255);
                        break;
                    case 0:
                        fontcolor = System.Windows.Media.Color.FromRgb(3, 254, 3);
                        break;
                    case 1:
                        fontcolor = System.Windows.Media.Color.FromRgb(254, 254, 3);
                        break;
                    case 2:
                        fontcolor = System.Windows.Media.Color.FromRgb(254, 3, 3);
                        break;
                    case 3:
                        fontcolor = System.Windows.Media.Color.FromRgb(3, 3, 254);
                        break;
                    case 4:
                        fontcolor = System.Windows.Media.Color.FromRgb(3, 254, 254);
                        break;
                    case 5:
                        fontcolor = System.Windows.Media.Color.FromRgb(254, 3, 254);
                        break;
                }
                new SolidColorBrush(fontcolor);
                delaycontrols[n].channellabel.Foreground = new SolidColorBrush(Colors.Black);
                speaker[n].Cursor = Cursors.Hand;
                drag.chan = n;
                if (vista)
                {
                    AddEffect();
                }
            }
            else if (!diagram.IsMouseCaptured)
            {
                delaycontrols[n].channellabel.Foreground = new SolidColorBrush(Colors.White);
                if (vista)
                {
                    if (speaker[drag.chan].BitmapEffect != null)
                    {
                        speaker[drag.chan].BitmapEffect = null;
                    }
                    else
                    {
                        RemoveEffect();
                    }
                }
            }
        }

        private void diagram_MouseMove(object sender, MouseEventArgs e)
        {
            Canvas diag = sender as Canvas;
            Point mousepos = e.GetPosition(diag);
            if (mousepos.X >= diagram.Width)
            {
                return;
            }
            if (diagram.IsMouseCaptured)
            {
                if (e.LeftButton == MouseButtonState.Pressed)
                {
                    double x = mousepos.X - drag.X;
                    if (x != 0.0)
                    {
                        float fmax = DSP.Delay.DelayInUnit(1f, globaldevicedata.channeldelay[drag.chan].unit, globaldevicedata.delaytemp);
                        _ = diagram.Width;
                        _ = speaker[0].Source.Width;
                        float factor = (float)(drag.value + x * (double)fmax / (diagram.Width - speaker[0].Source.Width));
                        if (factor < 0f)
                        {
                            factor = 0f;
                        }
                        else if (factor > fmax)
                        {
                            factor = fmax;
                        }
                        globaldevicedata.channeldelay[drag.chan].delayvalue = factor;
                        DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.CHANNELDELAY, drag.chan, 0, ref globaldevicedata.channeldelay[drag.chan]);
                        delaycontrols[drag.chan].SetDelay(globaldevicedata.channeldelay[drag.chan].delayvalue);
                        delaycontrols[drag.chan].SetBypass(globaldevicedata.channeldelay[drag.chan].bypass);
                        UpdateSpeakerPosition(drag.chan);
                        bodeplot.CalculateFilter00(DATATYPE.CHANNELDELAY, drag.chan);
                    }
                }
            }
            else if (drag.chan > -1 && speaker[drag.chan].IsMouseDirectlyOver && e.LeftButton == MouseButtonState.Pressed)
            {
                diagram.Cursor = Cursors.Hand;
                drag.X = mousepos.X;
                drag.value = globaldevicedata.channeldelay[drag.chan].delayvalue;
                diagram.CaptureMouse();
            }
        }

        private void UpdateSpeakerPosition(int c)
        {
            if (globaldevicedata != null)
            {
                float delay = DSP.Delay.DelayInMS(globaldevicedata.channeldelay[c].delayvalue, globaldevicedata.channeldelay[c].unit, globaldevicedata.delaytemp);
                double w = diagram.Width - speaker[0].Source.Width;
                Canvas.SetLeft(speaker[c], delay / fDelayMax * w);
            }
        }

        private void MouseButtonUp()
        {
            if (diagram.IsMouseCaptured)
            {
                diagram.ReleaseMouseCapture();
                diagram.Cursor = Cursors.Arrow;
                bool vista = Environment.OSVersion.Platform == PlatformID.Win32NT && !(Environment.OSVersion.Version.Major < 6);
                if (vista)
                {
                    if (speaker[drag.chan].BitmapEffect != null)
                    {
                        speaker[drag.chan].BitmapEffect = null;
                    }
                    else
                    {
                        RemoveEffect();
                    }
                }
                delaycontrols[drag.chan].channellabel.Foreground = new SolidColorBrush(Colors.White);
                speaker[drag.chan].Cursor = Cursors.Hand;
                UpdateSpeakerPosition(drag.chan);
            }
        }

        private void diagram_IsMouseCapturedChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
        }

        private void diagram_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            MouseButtonUp();
        }

        private void delay_Parameter(object sender, RoutedEventArgs e)
        {
            DelayParameterEventArgs args = e as DelayParameterEventArgs;
            DelayControl ctrl = sender as DelayControl;
            int ch = int.Parse(ctrl.Tag.ToString());
            if (globaldevicedata.channeldelay[ch].bypass != args.delay.bypass)
            {
                string uri;
                if (args.delay.bypass)
                {
                    uri = bypassimageuri;
                }
                else
                {
                    uri = this.uri[ch];
                }
                speaker[ch].Source = new BitmapImage(new Uri(uri));
            }
            globaldevicedata.channeldelay[ch] = args.delay;
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.CHANNELDELAY, ch, 0, ref globaldevicedata.channeldelay[ch]);
            delaycontrols[ch].SetDelay(globaldevicedata.channeldelay[ch].delayvalue);
            delaycontrols[ch].SetBypass(globaldevicedata.channeldelay[ch].bypass);
            UpdateSpeakerPosition(ch);
            bodeplot.CalculateFilter00(DATATYPE.CHANNELDELAY, ch);
        }

        public int OnTimer(int wParam, int lParam)
        {
            globaldevicedata.mr.request = REQUESTTYPE.READ;
            globaldevicedata.mr.type = MDATATYPE.TYPE_FLOAT;
            globaldevicedata.mr.idc = globaldevicedata.delaytempID;
            SingleInt32Union v = default(SingleInt32Union);
            v.fval = globaldevicedata.delaytemp;
            Marshal.WriteInt32(globaldevicedata.mr.lParam, v.ival);
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr) == 1)
            {
                v.ival = Marshal.ReadInt32(globaldevicedata.mr.lParam);
                globaldevicedata.delaytemp = v.fval;
                temp(v.fval);
                bool events = enable_events;
                enable_events = false;
                SetAllDelays();
                enable_events = events;
            }
            if (fingerprint != lParam)
            {
                fingerprint = lParam;
                for (int c = 0; c < 6; c++)
                {
                    delaycontrols[c].SetDelay(globaldevicedata.channeldelay[c].delayvalue);
                    delaycontrols[c].SetBypass(globaldevicedata.channeldelay[c].bypass);
                    string uri;
                    if (globaldevicedata.channeldelay[c].bypass)
                    {
                        uri = bypassimageuri;
                    }
                    else
                    {
                        uri = this.uri[c];
                    }
                    speaker[c].Source = new BitmapImage(new Uri(uri));
                    UpdateSpeakerPosition(c);
                    enable_events = false;
                    delayunit.SelectedIndex = (int)globaldevicedata.channeldelay[c].unit;
                    SetTempValue();
                    SetAllDelays();
                    enable_events = true;
                }
            }
            return 0;
        }

        private void SetTempValue()
        {
            if (tempunit.SelectedIndex == 0)
            {
                ((TextBox)tempvalue).Text = $"{Math.Round(globaldevicedata.delaytemp, 0)} °C";
            }
            else
            {
                ((TextBox)tempvalue).Text = $"{Math.Round(globaldevicedata.delaytemp * 1.8 + 32.0, 0)} °F";
            }
        }

        private void SetAllDelays()
        {
            delayunit.SelectedIndex = (int)globaldevicedata.channeldelay[0].unit;
            for (int c = 0; c < 6; c++)
            {
                delaycontrols[c].SetParameter(ref globaldevicedata.channeldelay[c]);
            }
        }

        private void UpdateDelayParameter(float oldtemp)
        {
            DSP.DELAYUNIT newunit = (DSP.DELAYUNIT)delayunit.SelectedIndex;
            for (int c = 0; c < 6; c++)
            {
                float ms = DSP.Delay.DelayInMS(globaldevicedata.channeldelay[c].delayvalue, globaldevicedata.channeldelay[c].unit, oldtemp);
                globaldevicedata.channeldelay[c].unit = newunit;
                globaldevicedata.channeldelay[c].delayvalue = DSP.Delay.DelayInUnit(ms / 1000.0f, newunit, globaldevicedata.delaytemp);
            }
        }

        private void WriteAllDelays()
        {
            for (int c = 0; c < 6; c++)
            {
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.CHANNELDELAY, c, 0, ref globaldevicedata.channeldelay[c]);
            }
        }

        private void WriteDelayTemp()
        {
            globaldevicedata.mr.request = REQUESTTYPE.WRITE;
            globaldevicedata.mr.type = MDATATYPE.TYPE_FLOAT;
            globaldevicedata.mr.idc = globaldevicedata.delaytempID;
            SingleInt32Union v = default(SingleInt32Union);
            v.fval = globaldevicedata.delaytemp;
            Marshal.WriteInt32(globaldevicedata.mr.lParam, v.ival);
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr) == 1)
            {
                v.ival = Marshal.ReadInt32(globaldevicedata.mr.lParam);
                globaldevicedata.delaytemp = v.fval;
                temp(v.fval);
                SetAllDelays();
            }
        }

        private void delayunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)
            {
                UpdateDelayParameter(globaldevicedata.delaytemp);
                SetAllDelays();
                WriteAllDelays();
                XAxis.SetDelayUnit = (DSP.DELAYUNIT)delayunit.SelectedIndex;
            }
        }

        private void tempunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)
            {
                SetTempValue();
            }
        }

        private bool GetTempFromString(ref string s, out float fval)
        {
            fval = 0f;
            string temp = "";
            char c;
            for (int i = 0; i < s.Length; i++)
            {
                c = s[i];
                if ((c < '0' || c > '9') && c != '.' && c != ',' && c != '-')
                {
                    if (c != ' ')
                    {
                        break;
                    }
                    continue;
                }
                if (c == ',')
                {
                    temp += '.';
                }
                else
                {
                    temp += c;
                }
            }
            return float.TryParse(temp, NumberStyles.Float, CultureInfo.InvariantCulture, out fval);
        }

        private void temp(float val)
        {
            globaldevicedata.delaytemp = val;
            SetTempValue();
        }

        private void tempvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            string str = ((TextBox)tempvalue).Text;
            if (GetTempFromString(ref str, out var fval))
            {
                fval -= 1f;
                if (tempunit.SelectedIndex == 1)
                {
                    fval = (fval - 32f) * 0.5555556f;
                }
                if (fval < -20f)
                {
                    fval = -20f;
                }
                else if (fval > 60f)
                {
                    fval = 60f;
                }
                _ = globaldevicedata.delaytemp;
                temp(fval);
                WriteDelayTemp();
            }
            else
            {
                temp(globaldevicedata.delaytemp);
            }
        }

        private void tempvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            string str = ((TextBox)tempvalue).Text;
            if (GetTempFromString(ref str, out var fval))
            {
                fval += 1f;
                if (tempunit.SelectedIndex == 1)
                {
                    fval = (fval - 32f) * 0.5555556f;
                }
                if (fval < -20f)
                {
                    fval = -20f;
                }
                else if (fval > 60f)
                {
                    fval = 60f;
                }
                _ = globaldevicedata.delaytemp;
                temp(fval);
                WriteDelayTemp();
            }
            else
            {
                temp(globaldevicedata.delaytemp);
            }
        }

        private void tempvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            string str = ((TextBox)tempvalue).Text;
            if (GetTempFromString(ref str, out var fval))
            {
                if (tempunit.SelectedIndex == 1)
                {
                    fval = (fval - 32f) * 0.5555556f;
                }
                if (fval < -20f)
                {
                    fval = -20f;
                }
                else if (fval > 60f)
                {
                    fval = 60f;
                }
                _ = globaldevicedata.delaytemp;
                temp(fval);
                WriteDelayTemp();
            }
            else
            {
                temp(globaldevicedata.delaytemp);
            }
        }

        private void tempvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            temp(globaldevicedata.delaytemp);
        }

        [GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
        [DebuggerNonUserCode]
        public void InitializeComponent()
        {
            if (!_contentLoaded)
            {
                _contentLoaded = true;
                Uri resourceLocater = new Uri("/DSPControllerUI;component/dsp%20dialogs/channeldelaywindow.xaml", UriKind.Relative);
                Application.LoadComponent(this, resourceLocater);
            }
        }

        [GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
        [DebuggerNonUserCode]
        internal Delegate _CreateDelegate(Type delegateType, string handler)
        {
            return Delegate.CreateDelegate(delegateType, this, handler);
        }

        [GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
        [DebuggerNonUserCode]
        [EditorBrowsable(EditorBrowsableState.Never)]
        void IComponentConnector.Connect(int connectionId, object target)
        {
            switch (connectionId)
            {
                case 1:
                    ((ChannelDelayWindow)target).Loaded += UserControl_Loaded;
                    break;
                case 2:
                    LayoutRoot = (Grid)target;
                    break;
                case 3:
                    diagram = (Canvas)target;
                    diagram.MouseMove += diagram_MouseMove;
                    diagram.MouseLeftButtonUp += diagram_MouseLeftButtonUp;
                    diagram.SizeChanged += diagram_SizeChanged;
                    diagram.IsVisibleChanged += diagram_IsVisibleChanged;
                    break;
                case 4:
                    h0 = (Line)target;
                    break;
                case 5:
                    h1 = (Line)target;
                    break;
                case 6:
                    h2 = (Line)target;
                    break;
                case 7:
                    h3 = (Line)target;
                    break;
                case 8:
                    h4 = (Line)target;
                    break;
                case 9:
                    h5 = (Line)target;
                    break;
                case 10:
                    h6 = (Line)target;
                    break;
                case 11:
                    v0 = (Line)target;
                    break;
                case 12:
                    v27 = (Line)target;
                    break;
                case 13:
                    SpeakerMagenta = (Image)target;
                    SpeakerMagenta.IsMouseDirectlyOverChanged += diagram_IsMouseDirectlyOverChanged;
                    SpeakerMagenta.IsMouseCapturedChanged += diagram_IsMouseCapturedChanged;
                    break;
                case 14:
                    SpeakerLightBlue = (Image)target;
                    SpeakerLightBlue.IsMouseDirectlyOverChanged += diagram_IsMouseDirectlyOverChanged;
                    SpeakerLightBlue.IsMouseCapturedChanged += diagram_IsMouseCapturedChanged;
                    break;
                case 15:
                    SpeakerYellow = (Image)target;
                    SpeakerYellow.IsMouseDirectlyOverChanged += diagram_IsMouseDirectlyOverChanged;
                    SpeakerYellow.IsMouseCapturedChanged += diagram_IsMouseCapturedChanged;
                    break;
                case 16:
                    SpeakerRed = (Image)target;
                    SpeakerRed.IsMouseDirectlyOverChanged += diagram_IsMouseDirectlyOverChanged;
                    break;
                case 17:
                    SpeakerOrange = (Image)target;
                    SpeakerOrange.IsMouseDirectlyOverChanged += diagram_IsMouseDirectlyOverChanged;
                    SpeakerOrange.IsMouseCapturedChanged += diagram_IsMouseCapturedChanged;
                    break;
                case 18:
                    SpeakerGreen = (Image)target;
                    SpeakerGreen.IsMouseDirectlyOverChanged += diagram_IsMouseDirectlyOverChanged;
                    SpeakerGreen.IsMouseCapturedChanged += diagram_IsMouseCapturedChanged;
                    break;
                case 19:
                    XAxis = (LinAxis)target;
                    break;
                case 20:
                    delayunit = (ComboBox)target;
                    delayunit.SelectionChanged += delayunit_SelectionChanged;
                    break;
                case 21:
                    tempvalue = (UpDownControl)target;
                    tempvalue.ValueDown += tempvalue_ValueDown;
                    tempvalue.ValueUp += tempvalue_ValueUp;
                    tempvalue.ValueChanged += tempvalue_ValueChanged;
                    tempvalue.ValueCancelled += tempvalue_ValueCancelled;
                    break;
                case 22:
                    tempunit = (ComboBox)target;
                    tempunit.SelectionChanged += tempunit_SelectionChanged;
                    break;
                case 23:
                    delaybank = (Grid)target;
                    break;
                case 24:
                    delay1 = (DelayControl)target;
                    break;
                case 25:
                    delay2 = (DelayControl)target;
                    break;
                case 26:
                    delay3 = (DelayControl)target;
                    break;
                case 27:
                    delay4 = (DelayControl)target;
                    break;
                case 28:
                    delay5 = (DelayControl)target;
                    break;
                case 29:
                    delay6 = (DelayControl)target;
                    break;
                default:
                    _contentLoaded = true;
                    break;
            }
        }
    }
}
