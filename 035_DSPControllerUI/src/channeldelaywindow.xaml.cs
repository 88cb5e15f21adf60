/*
 * Drives a one-channel delay editor: a speaker image is dragged along a canvas to set the channel
 * delay, next to a numeric DelayControl and a temperature field. A dragged or typed delay, or a
 * change of unit, updates globaldevicedata.channeldelay, writes it to the device through
 * DeviceInterface.DeviceMessage, refreshes the control, moves the speaker and, for dragged or
 * typed delays, asks bodeplot to recalculate. Temperature is read and written through the mr
 * request block, and unit conversions go through Delay at the current temperature. The owner must
 * assign globaldevicedata and bodeplot before device-touching handlers run, and enable_events
 * silences selection handlers while the code itself changes combo boxes.
 */
namespace DSPControllerUI
{
    using DSP;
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

    public partial class ChannelDelayWindow : UserControl
    {
        /// <summary>
        /// Shared device state; the size, visibility and positioning paths check it for null, but
        /// the drag, delay, timer and temperature paths use it directly.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Last lParam passed to OnTimer; the full control refresh runs only when a new lParam
        /// differs from it.
        /// </summary>
        private int fingerprint;
        public Bodeplot bodeplot;
        /// <summary>
        /// While false, the delayunit and tempunit selection handlers do nothing, so programmatic
        /// SelectedIndex changes neither convert nor rewrite delays.
        /// </summary>
        private bool enable_events;
        /// <summary>
        /// Delay in milliseconds that maps to the right end of the speaker's travel in
        /// UpdateSpeakerPosition.
        /// </summary>
        private float fDelayMax = 1000f;
        /// <summary>
        /// Holds the hovered channel plus the mouse X and delay value captured when a drag starts.
        /// </summary>
        private DragOperation drag = new DragOperation();
        /// <summary>
        /// Per-channel arrays indexed by channel number; all loops here run over the single channel
        /// 0.
        /// </summary>
        private System.Windows.Controls.Image[] speaker = new System.Windows.Controls.Image[1];
        private DelayControl[] delaycontrols = new DelayControl[1];
        private string[] uri = new string[1];
        /// <summary>
        /// Image shown for a channel whose delay is bypassed, in place of its entry in uri.
        /// </summary>
        private string bypassimageuri = string.Format("pack://application:,,,/DSPControllerUI;component/images/speakergray.png", new object[0]);

        /// <summary>
        /// Wires channel 0 to the XAML delay control and speaker image and loads its normal image;
        /// drag.chan starts at 0 so the speaker is addressable before any hover.
        /// </summary>
        public ChannelDelayWindow()
        {
            this.InitializeComponent();
            this.drag.tag = -1;
            this.drag.chan = 0;
            this.delaycontrols[0] = this.delay1;
            this.speaker[0] = this.SpeakerGreen;
            this.uri[0] = string.Format("pack://application:,,,/DSPControllerUI;component/images/speakergreen.png", new object[0]);
            for (int i = 0; i < 1; i++)
            {
                this.speaker[i].Source = new BitmapImage(new Uri(this.uri[i]));
            }
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            this.delaycontrols[0].channellabel.Style = (Style)this.FindResource("GreenLabelStyle");
            // Both combo boxes default to index 0 with events off, so loading triggers no delay
            // conversion or device write.
            this.enable_events = false;
            this.tempunit.SelectedIndex = 0;
            this.delayunit.SelectedIndex = 0;
            this.enable_events = true;
        }

        /// <summary>
        /// The speaker's X scales with canvas width, so it is recomputed from the stored delay
        /// whenever the width changes.
        /// </summary>
        private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (this.globaldevicedata != null)
            {
                for (int i = 0; i < 1; i++)
                {
                    this.UpdateSpeakerPosition(i);
                    this.delaycontrols[i].SetParameter(ref this.globaldevicedata.channeldelay[i]);
                }
            }
        }

        private void diagram_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (this.globaldevicedata != null)
            {
                // Repositions only when the diagram becomes visible and already has a positive
                // Width.
                if (((bool)e.NewValue) && (this.diagram.Width > 0.0))
                {
                    for (int i = 0; i < 1; i++)
                    {
                        this.UpdateSpeakerPosition(i);
                        this.delaycontrols[i].SetParameter(ref this.globaldevicedata.channeldelay[i]);
                    }
                }
            }
        }

        /// <summary>
        /// Glow drawn around the speaker of drag.chan while it is hovered or dragged.
        /// </summary>
        private void AddEffect()
        {
            DropShadowEffect effect = new DropShadowEffect
            {
                Color = Colors.White,
                ShadowDepth = 0.0,
                BlurRadius = 6.0
            };
            this.speaker[this.drag.chan].Effect = effect;
        }

        private void RemoveEffect()
        {
            this.speaker[this.drag.chan].Effect = null;
        }

        /// <summary>
        /// The image Tag holds the channel index as text. Entering sets drag.chan so a later press
        /// in MouseMove drags that speaker; leaving restores the label only when no drag holds the
        /// capture, so the highlight stays for the whole drag.
        /// </summary>
        private void diagram_IsMouseDirectlyOverChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            System.Windows.Controls.Image image = sender as System.Windows.Controls.Image;
            int index = int.Parse(image.Tag.ToString());
            // The glow is applied and removed only on Windows NT major version 6 or later.
            bool vistaOrLater = (Environment.OSVersion.Platform == PlatformID.Win32NT) && (Environment.OSVersion.Version.Major >= 6);
            if ((bool)e.NewValue)
            {
                Color channelColor;
                SolidColorBrush brush;
                switch (index)
                {
                    case 0:
                        channelColor = System.Windows.Media.Color.FromRgb(3, 0xfe, 3);
                        break;

                    case 1:
                        channelColor = System.Windows.Media.Color.FromRgb(0xfe, 0xfe, 3);
                        break;

                    case 2:
                        channelColor = System.Windows.Media.Color.FromRgb(0xfe, 3, 3);
                        break;

                    case 3:
                        channelColor = System.Windows.Media.Color.FromRgb(3, 3, 0xfe);
                        break;

                    case 4:
                        channelColor = System.Windows.Media.Color.FromRgb(3, 0xfe, 0xfe);
                        break;

                    case 5:
                        channelColor = System.Windows.Media.Color.FromRgb(0xfe, 3, 0xfe);
                        break;

                    default:
                        channelColor = System.Windows.Media.Color.FromRgb(0xff, 0xff, 0xff);
                        break;
                }
                brush = new SolidColorBrush(channelColor);
                this.delaycontrols[index].channellabel.Foreground = new SolidColorBrush(System.Windows.Media.Colors.Black);
                this.speaker[index].Cursor = System.Windows.Input.Cursors.Hand;
                this.drag.chan = index;
                if (vistaOrLater)
                {
                    this.AddEffect();
                }
            }
            else if (!this.diagram.IsMouseCaptured)
            {
                this.delaycontrols[index].channellabel.Foreground = new SolidColorBrush(System.Windows.Media.Colors.White);
                if (vistaOrLater)
                {
                    // A BitmapEffect, if one is set, is cleared instead of the Effect.
                    if (this.speaker[this.drag.chan].BitmapEffect != null)
                    {
                        this.speaker[this.drag.chan].BitmapEffect = null;
                    }
                    else
                    {
                        this.RemoveEffect();
                    }
                }
            }
        }

        /// <summary>
        /// Works in two phases: with no capture, a left press directly over the hovered speaker
        /// records the anchor X and current delay and captures the mouse; while captured, each move
        /// sets the delay from that anchor plus the pixel offset. Positions at or beyond the canvas
        /// Width are ignored.
        /// </summary>
        private void diagram_MouseMove(object sender, System.Windows.Input.MouseEventArgs e)
        {
            System.Windows.Controls.Canvas canvas = sender as System.Windows.Controls.Canvas;
            Point currentmouseposition = e.GetPosition(canvas);
            if (currentmouseposition.X < this.diagram.Width)
            {
                if (this.diagram.IsMouseCaptured)
                {
                    if (e.LeftButton == MouseButtonState.Pressed)
                    {
                        double length = currentmouseposition.X - this.drag.X;
                        if (length != 0.0)
                        {
                            // One second expressed in the channel's unit at the current
                            // temperature; it is both the span of the full track and the upper
                            // clamp.
                            float delay = Delay.DelayInUnit(1f, this.globaldevicedata.channeldelay[this.drag.chan].unit, this.globaldevicedata.delaytemp);
                            // Pixels map linearly over the canvas width minus the speaker width:
                            // with a 500 px canvas and a 100 px image the track is 400 px, so
                            // moving 40 px right of the anchor adds a tenth of that one-second
                            // span to the start value.
                            float value = (float)(this.drag.value + ((length * delay) / (this.diagram.Width - this.speaker[0].Source.Width)));
                            if (value < 0f)
                            {
                                value = 0f;
                            }
                            else if (value > delay)
                            {
                                value = delay;
                            }
                            this.globaldevicedata.channeldelay[this.drag.chan].delayvalue = value;
                            // Each move is written to the device at once; the control, speaker and
                            // bode plot are then refreshed from the stored value.
                            DeviceInterface.DeviceMessage(this.globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.CHANNELDELAY, this.drag.chan, 0, ref this.globaldevicedata.channeldelay[this.drag.chan]);
                            this.delaycontrols[this.drag.chan].SetDelay(this.globaldevicedata.channeldelay[this.drag.chan].delayvalue);
                            this.delaycontrols[this.drag.chan].SetBypass(this.globaldevicedata.channeldelay[this.drag.chan].bypass);
                            this.UpdateSpeakerPosition(this.drag.chan);
                            this.bodeplot.CalculateFilter00(DATATYPE.CHANNELDELAY, this.drag.chan);
                        }
                    }
                }
                else if ((this.drag.chan > -1) && this.speaker[this.drag.chan].IsMouseDirectlyOver && (e.LeftButton == MouseButtonState.Pressed))
                {
                    // Drag start needs a hovered channel and the pointer directly over that
                    // channel's speaker.
                    this.diagram.Cursor = System.Windows.Input.Cursors.Hand;
                    this.drag.X = currentmouseposition.X;
                    this.drag.value = this.globaldevicedata.channeldelay[this.drag.chan].delayvalue;
                    this.diagram.CaptureMouse();
                }
            }
        }

        /// <summary>
        /// Converts the delay to milliseconds and places the speaker proportionally: at 500 ms with
        /// fDelayMax 1000, a 500 px canvas and a 100 px image, Left is 0.5 × 400 = 200. Every
        /// speaker uses the image width of speaker 0.
        /// </summary>
        private void UpdateSpeakerPosition(int c)
        {
            if (this.globaldevicedata != null)
            {
                float delayms = Delay.DelayInMS(this.globaldevicedata.channeldelay[c].delayvalue, this.globaldevicedata.channeldelay[c].unit, this.globaldevicedata.delaytemp);
                double width = this.diagram.Width;
                double speakerwidth = this.speaker[0].Source.Width;
                double left = ((delayms / this.fDelayMax) * (width - speakerwidth));
                Canvas.SetLeft(this.speaker[c], left);
            }
        }

        /// <summary>
        /// Ends a drag by releasing capture, restoring the arrow cursor, glow and white label, and
        /// snapping the speaker to the stored delay; without a capture it does nothing.
        /// </summary>
        private void MouseButtonUp()
        {
            if (this.diagram.IsMouseCaptured)
            {
                this.diagram.ReleaseMouseCapture();
                this.diagram.Cursor = System.Windows.Input.Cursors.Arrow;
                bool vistaOrLater = (Environment.OSVersion.Platform == PlatformID.Win32NT) && (Environment.OSVersion.Version.Major >= 6);
                if (vistaOrLater)
                {
                    if (this.speaker[this.drag.chan].BitmapEffect != null)
                    {
                        this.speaker[this.drag.chan].BitmapEffect = null;
                    }
                    else
                    {
                        this.RemoveEffect();
                    }
                }
                this.delaycontrols[this.drag.chan].channellabel.Foreground = new SolidColorBrush(System.Windows.Media.Colors.White);
                this.speaker[this.drag.chan].Cursor = System.Windows.Input.Cursors.Hand;
                this.UpdateSpeakerPosition(this.drag.chan);
            }
        }

        private void diagram_IsMouseCapturedChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
        }

        private void diagram_MouseLeftButtonUp(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            this.MouseButtonUp();
        }

        /// <summary>
        /// Raised by a DelayControl carrying a full delay record; the control's Tag gives the
        /// channel index.
        /// </summary>
        private void delay_Parameter(object sender, RoutedEventArgs e)
        {
            System.Windows.Controls.Image image;
            DelayParameterEventArgs args = e as DelayParameterEventArgs;
            DelayControl control = sender as DelayControl;
            int index = int.Parse(control.Tag.ToString());
            // The image is reloaded only when bypass flips, so the comparison must run before the
            // stored record is overwritten.
            if (this.globaldevicedata.channeldelay[index].bypass != args.delay.bypass)
            {
                string str = args.delay.bypass ? this.bypassimageuri : this.uri[index];
                image = this.speaker[index];
                image.Source = new BitmapImage(new Uri(str));
            }
            this.globaldevicedata.channeldelay[index] = args.delay;
            DeviceInterface.DeviceMessage(this.globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.CHANNELDELAY, index, 0, ref this.globaldevicedata.channeldelay[index]);
            this.delaycontrols[index].SetDelay(this.globaldevicedata.channeldelay[index].delayvalue);
            this.delaycontrols[index].SetBypass(this.globaldevicedata.channeldelay[index].bypass);
            this.UpdateSpeakerPosition(index);
            this.bodeplot.CalculateFilter00(DATATYPE.CHANNELDELAY, index);
        }

        /// <summary>
        /// Always asks the device for the temperature: the current value goes as raw float bits
        /// into mr.lParam and, if DeviceMessage returns 1, the returned bits become the new
        /// delaytemp. The channel refresh below runs only when lParam differs from the last one
        /// seen, so an unchanged fingerprint costs just the temperature read.
        /// </summary>
        public int OnTimer(int wParam, int lParam)
        {
            this.globaldevicedata.mr.request = REQUESTTYPE.READ;
            this.globaldevicedata.mr.type = MDATATYPE.TYPE_FLOAT;
            this.globaldevicedata.mr.idc = this.globaldevicedata.delaytempID;
            // The union reinterprets the float's bits as an int so Marshal.WriteInt32 can store
            // them in unmanaged memory.
            SingleInt32Union union = new SingleInt32Union();
            union.fval = this.globaldevicedata.delaytemp;
            Marshal.WriteInt32(this.globaldevicedata.mr.lParam, union.ival);
            if (DeviceInterface.DeviceMessage(this.globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref this.globaldevicedata.mr) == 1)
            {
                union.ival = Marshal.ReadInt32(this.globaldevicedata.mr.lParam);
                this.globaldevicedata.delaytemp = union.fval;
                this.temp(union.fval);
                this.SetAllDelays();
            }
            if (this.fingerprint == lParam)
            {
                return 0;
            }
            this.fingerprint = lParam;
            for (int i = 0; i < 1; i++)
            {
                this.delaycontrols[i].SetDelay(this.globaldevicedata.channeldelay[i].delayvalue);
                this.delaycontrols[i].SetBypass(this.globaldevicedata.channeldelay[i].bypass);
                string str = this.globaldevicedata.channeldelay[i].bypass ? this.bypassimageuri : this.uri[i];
                System.Windows.Controls.Image image = this.speaker[i];
                image.Source = new BitmapImage(new Uri(str));
                this.UpdateSpeakerPosition(i);
                // Events are off while the unit combo is set so delayunit_SelectionChanged does
                // not convert and rewrite the delays just read.
                this.enable_events = false;
                this.delayunit.SelectedIndex = (int)this.globaldevicedata.channeldelay[i].unit;
                this.SetTempValue();
                this.SetAllDelays();
                this.enable_events = true;
            }
            return 0;
        }

        /// <summary>
        /// Shows delaytemp, held in Celsius, rounded to whole degrees; index 1 shows Fahrenheit
        /// instead, so 25 °C appears as 77 °F.
        /// </summary>
        private void SetTempValue()
        {
            if (this.tempunit.SelectedIndex == 0)
            {
                double celsius = Math.Round((double)this.globaldevicedata.delaytemp, 0);
                string text = string.Concat(new object[] { celsius, " °C" });
                this.tempvalue.Text = text;
            }
            else
            {
                double fahrenheit = Math.Round((this.globaldevicedata.delaytemp * 1.8) + 32.0, 0);
                string text = string.Concat(new object[] { fahrenheit, " °F" });
                this.tempvalue.Text = text;
            }
        }

        /// <summary>
        /// Sets the unit combo from channel 0 and pushes each stored delay record into its control.
        /// With enable_events true, a changed SelectedIndex raises delayunit_SelectionChanged.
        /// </summary>
        private void SetAllDelays()
        {
            this.delayunit.SelectedIndex = (int)this.globaldevicedata.channeldelay[0].unit;
            for (int i = 0; i < 1; i++)
            {
                this.delaycontrols[i].SetParameter(ref this.globaldevicedata.channeldelay[i]);
            }
        }

        /// <summary>
        /// Re-expresses each delay in the unit chosen in delayunit: first to milliseconds at
        /// oldtemp, then milliseconds divided by 1000 into the new unit at the current delaytemp,
        /// so the delay stays the same across a unit change.
        /// </summary>
        private void UpdateDelayParameter(float oldtemp)
        {
            DELAYUNIT unit = (DELAYUNIT)this.delayunit.SelectedIndex;
            for (int i = 0; i < 1; i++)
            {
                float val = Delay.DelayInMS(this.globaldevicedata.channeldelay[i].delayvalue, this.globaldevicedata.channeldelay[i].unit, oldtemp);
                this.globaldevicedata.channeldelay[i].unit = unit;
                this.globaldevicedata.channeldelay[i].delayvalue = Delay.DelayInUnit(val / 1000f, unit, this.globaldevicedata.delaytemp);
            }
        }

        private void WriteAllDelays()
        {
            for (int i = 0; i < 1; i++)
            {
                DeviceInterface.DeviceMessage(this.globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.CHANNELDELAY, i, 0, ref this.globaldevicedata.channeldelay[i]);
            }
        }

        /// <summary>
        /// Same request block as OnTimer but with WRITE; on a return of 1 the value read back
        /// replaces delaytemp and the display.
        /// </summary>
        private void WriteDelayTemp()
        {
            this.globaldevicedata.mr.request = REQUESTTYPE.WRITE;
            this.globaldevicedata.mr.type = MDATATYPE.TYPE_FLOAT;
            this.globaldevicedata.mr.idc = this.globaldevicedata.delaytempID;
            SingleInt32Union union = new SingleInt32Union();
            union.fval = this.globaldevicedata.delaytemp;
            Marshal.WriteInt32(this.globaldevicedata.mr.lParam, union.ival);
            if (DeviceInterface.DeviceMessage(this.globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref this.globaldevicedata.mr) == 1)
            {
                union.ival = Marshal.ReadInt32(this.globaldevicedata.mr.lParam);
                this.globaldevicedata.delaytemp = union.fval;
                this.temp(union.fval);
                this.SetAllDelays();
            }
        }

        /// <summary>
        /// Converts all delays to the new unit, refreshes the controls, writes every channel to the
        /// device and passes the unit to XAxis.
        /// </summary>
        private void delayunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (this.enable_events)
            {
                this.UpdateDelayParameter(this.globaldevicedata.delaytemp);
                this.SetAllDelays();
                this.WriteAllDelays();
                this.XAxis.SetDelayUnit = (DELAYUNIT)this.delayunit.SelectedIndex;
            }
        }

        private void tempunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (this.enable_events)
            {
                this.SetTempValue();
            }
        }

        /// <summary>
        /// Builds a number from the leading characters of s: digits, '.' and '-' are kept, ','
        /// becomes '.', spaces are skipped and the first other character ends the scan. "25 °C"
        /// gives 25 and "1,5" gives 1.5; with nothing parseable it returns false. The invariant
        /// culture makes '.' the decimal point.
        /// </summary>
        private bool GetTempFromString(ref string s, out float fval)
        {
            fval = 0f;
            string str = "";
            foreach (char ch in s)
            {
                if ((((ch >= '0') && (ch <= '9')) || (ch == '.')) || ((ch == ',') || (ch == '-')))
                {
                    if (ch == ',')
                    {
                        str = str + '.';
                    }
                    else
                    {
                        str = str + ch;
                    }
                }
                else if (ch != ' ')
                {
                    break;
                }
            }
            return float.TryParse(str, NumberStyles.Float, CultureInfo.InvariantCulture, out fval);
        }

        /// <summary>
        /// Stores a Celsius value and redisplays it in the selected unit.
        /// </summary>
        private void temp(float val)
        {
            this.globaldevicedata.delaytemp = val;
            this.SetTempValue();
        }

        /// <summary>
        /// Steps one degree down in the displayed unit, converts Fahrenheit to Celsius, clamps to
        /// -20..60 °C and writes to the device; unparseable text is replaced by the stored value.
        /// </summary>
        private void tempvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            float res;
            string s = this.tempvalue.Text;
            if (this.GetTempFromString(ref s, out res))
            {
                res -= 1f;
                if (this.tempunit.SelectedIndex == 1)
                {
                    // Fahrenheit to Celsius: 76 °F becomes (76 − 32) × 5/9 ≈ 24.4 °C.
                    res = (res - 32f) * 0.5555556f;
                }
                // The clamp applies in Celsius, after conversion.
                if (res < -20f)
                {
                    res = -20f;
                }
                else if (res > 60f)
                {
                    res = 60f;
                }
                this.temp(res);
                this.WriteDelayTemp();
            }
            else
            {
                this.temp(this.globaldevicedata.delaytemp);
            }
        }

        /// <summary>
        /// Same as ValueDown but one degree up: "77 °F" becomes 78 °F, about 25.6 °C.
        /// </summary>
        private void tempvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            float res;
            string s = this.tempvalue.Text;
            if (this.GetTempFromString(ref s, out res))
            {
                res += 1f;
                if (this.tempunit.SelectedIndex == 1)
                {
                    res = (res - 32f) * 0.5555556f;
                }
                if (res < -20f)
                {
                    res = -20f;
                }
                else if (res > 60f)
                {
                    res = 60f;
                }
                this.temp(res);
                this.WriteDelayTemp();
            }
            else
            {
                this.temp(this.globaldevicedata.delaytemp);
            }
        }

        /// <summary>
        /// Applies a typed value without stepping, using the same conversion, clamp and device
        /// write.
        /// </summary>
        private void tempvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            float res;
            string s = this.tempvalue.Text;
            if (this.GetTempFromString(ref s, out res))
            {
                if (this.tempunit.SelectedIndex == 1)
                {
                    res = (res - 32f) * 0.5555556f;
                }
                if (res < -20f)
                {
                    res = -20f;
                }
                else if (res > 60f)
                {
                    res = 60f;
                }
                this.temp(res);
                this.WriteDelayTemp();
            }
            else
            {
                this.temp(this.globaldevicedata.delaytemp);
            }
        }

        /// <summary>
        /// Discards the edit by redisplaying the stored temperature.
        /// </summary>
        private void tempvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            this.temp(this.globaldevicedata.delaytemp);
        }
    }
}
