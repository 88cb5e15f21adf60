/*
 * Shows six line-array delay channels as speaker icons on a canvas, placing each icon across the
 * canvas in proportion to its channel's delay, and keeps the icons, the six DelayControl panels,
 * the device and the Bode plot in step. Dragging an icon and editing a DelayControl both store the
 * new value in globaldevicedata.linearraydelay, send it to the device with DeviceMessage, echo it
 * back into the control, move the icon and recompute the plot. A shared temperature, stored in °C
 * and shown in °C or °F, is read and written through a MASTEREQ function message and is passed to
 * every delay-unit conversion. OnTimer polls that temperature and reloads all channels when its
 * lParam fingerprint changes, while enable_events blocks the combo-box handlers whenever code sets
 * their selection.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Effects;
using System.Windows.Input;
using System.Runtime.InteropServices;
using System.Globalization;

using DSP;

namespace DSPControllerUI
{
    public partial class LineArrayDelayWindow : UserControl
    {
        /// <summary>
        /// Device state that the handlers read and write; it is never assigned in this class, so
        /// several handlers check it for null before using it.
        /// </summary>
        public DEVICE globaldevicedata;

        /// <summary>
        /// Last lParam passed to OnTimer; a different value makes OnTimer reload all six channels
        /// into the controls and icons.
        /// </summary>
        private int fingerprint;
        /// <summary>
        /// Delay in milliseconds that places an icon at the right end of its track; see
        /// UpdateSpeakerPosition.
        /// </summary>
        private float fDelayMax = 100;

        /// <summary>
        /// Receives CalculateFilter00 after every delay change so the plot includes the new channel
        /// delay.
        /// </summary>
        public Bodeplot bodeplot;
        /// <summary>
        /// Drag state: chan is the channel last hovered, while X and value are the mouse position
        /// and the delay recorded when a drag starts.
        /// </summary>
        private DragOperation drag = new DragOperation();
        /// <summary>
        /// Index 0..5 is the channel number, and the same order is used by the icons, the controls,
        /// the image paths, the label styles and the hover colours.
        /// </summary>
        private Image[] speaker = new Image[6];
        private DelayControl[] delaycontrols = new DelayControl[6];
        private string[] uri = new string[6];
        /// <summary>
        /// Grey icon that is shown instead of the channel colour while a channel is bypassed.
        /// </summary>
        private string bypassimageuri = String.Format("pack://application:,,,/DSPControllerUI;component/images/speakergray.png");
        /// <summary>
        /// While false, the delayunit and tempunit selection handlers do nothing, so code can set
        /// the combo boxes without converting or writing delays.
        /// </summary>
        private bool enable_events;

        public LineArrayDelayWindow()
        {
            InitializeComponent();

            // drag.chan starts at 0 so speaker[drag.chan] is a valid index before any icon has
            // been hovered.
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

            uri[0] = String.Format("pack://application:,,,/DSPControllerUI;component/images/speakergreen.png");
            uri[1] = String.Format("pack://application:,,,/DSPControllerUI;component/images/speakerorange.png");
            uri[2] = String.Format("pack://application:,,,/DSPControllerUI;component/images/speakerred.png");
            uri[3] = String.Format("pack://application:,,,/DSPControllerUI;component/images/speakeryellow.png");
            uri[4] = String.Format("pack://application:,,,/DSPControllerUI;component/images/speakerlightblue.png");
            uri[5] = String.Format("pack://application:,,,/DSPControllerUI;component/images/speakermagenta.png");

            // Each icon starts with its colour image; delay_Parameter and OnTimer later swap it
            // for the grey image while the channel is bypassed.
            for (int c = 0; c < 6; ++c)
            {
                speaker[c].Source = new System.Windows.Media.Imaging.BitmapImage(new Uri(uri[c]));
            }
        }
       
        /////////////////////////////Initialisation Routine  /////////////////////////////
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            delaycontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle");
            delaycontrols[1].channellabel.Style = (Style)FindResource("OrangeLabelStyle");
            delaycontrols[2].channellabel.Style = (Style)FindResource("RedLabelStyle");
            delaycontrols[3].channellabel.Style = (Style)FindResource("YellowLabelStyle");
            delaycontrols[4].channellabel.Style = (Style)FindResource("LightBlueLabelStyle");
            delaycontrols[5].channellabel.Style = (Style)FindResource("MagentaLabelStyle");
            // Setting SelectedIndex raises SelectionChanged, and clearing enable_events first
            // keeps delayunit_SelectionChanged from converting and writing every delay during
            // load.
            enable_events = false;
            tempunit.SelectedIndex = 0;
            delayunit.SelectedIndex = 0;
            enable_events = true;
        }

        //////////////////////////////////////////////////////////////////////////////////
        private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Icon positions scale with diagram.Width, so each resize recomputes every position
            // and refreshes the controls.
            if(globaldevicedata != null)
            {
                for (int ch = 0; ch < 6; ++ch)
                {
                    UpdateSpeakerPosition(ch);
                    delaycontrols[ch].SetParameter(ref globaldevicedata.linearraydelay[ch]);
                }
            } // globaldevicedata != null
        }
        private void diagram_IsVisibleChanged(object sender, System.Windows.DependencyPropertyChangedEventArgs e)
        {
            if(globaldevicedata == null)
            {
                return;
            }
            // Acts only when the canvas becomes visible, already has a width and the delay array
            // exists.
            if ((bool)e.NewValue == true && diagram.Width > 0 && globaldevicedata.linearraydelay != null)
            {
                for (int ch = 0; ch < 6; ++ch)
                {
                    UpdateSpeakerPosition(ch);
                    delaycontrols[ch].SetParameter(ref globaldevicedata.linearraydelay[ch]);
                }
            }
        }
        /////////////////////////////Adjusting Distances  /////////////////////////////
        private void AddEffect()
        {
            // A white shadow with zero depth blurs evenly around the icon and marks the hovered or
            // dragged channel.
            DropShadowEffect dropShadowEffect = new DropShadowEffect();
            dropShadowEffect.Color = Colors.White;
            dropShadowEffect.ShadowDepth = 0.0;
            dropShadowEffect.BlurRadius = 6;
            speaker[drag.chan].Effect = dropShadowEffect;
        }
        private void RemoveEffect()
        {
            // Clears the effect on the channel in drag.chan, so drag.chan must still name the
            // highlighted icon when this runs.
            speaker[drag.chan].Effect = null;
        }
        private void diagram_IsMouseDirectlyOverChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // sender is a speaker icon whose Tag holds its channel index, 0..5.
            Image speaker = sender as Image;
            int chan = int.Parse(speaker.Tag.ToString());
            // The highlight effect is used only on an NT-family OS with a major version of 6 or
            // later.
            bool isXP = Environment.OSVersion.Platform == PlatformID.Win32NT && Environment.OSVersion.Version.Major >= 6 ;

            // On entering an icon, the channel label takes the channel's colour as its background
            // with black text.
            if ((bool)e.NewValue == true)
            {
                Color color;
                switch (chan)
                {
                    case 0: color = Color.FromRgb(3, 254, 3); break;
                    case 1: color = Color.FromRgb(254, 254, 3); break;
                    case 2: color = Color.FromRgb(254, 3, 3); break;
                    case 3: color = Color.FromRgb(3, 3, 254); break;
                    case 4: color = Color.FromRgb(3, 254, 254); break;
                    case 5: color = Color.FromRgb(254, 3, 254); break;
                    default: color = Color.FromRgb(255, 255, 255); break;
                }
                
                SolidColorBrush brush1 = new SolidColorBrush(color);
                delaycontrols[chan].channellabel.Foreground = new SolidColorBrush(Colors.Black);
                speaker.Cursor = Cursors.Hand;
                delaycontrols[chan].channellabel.Background = brush1;
                // diagram_MouseMove uses drag.chan to decide which icon a button press starts
                // dragging, so it must be set here on hover.
                drag.chan = chan;
                if (isXP)
                {
                    AddEffect();
                }
            } // mouse directly over == true
            else
            {
                // Leaving an icon during a drag keeps the highlight, because the pointer can move
                // off the icon while the canvas holds mouse capture.
                if (diagram.IsMouseCaptured == false)
                {
                    delaycontrols[chan].channellabel.Foreground = new SolidColorBrush(Colors.White);
                    if (isXP)
                    {
                        if (this.speaker[drag.chan].BitmapEffect == null)
                        {
                            RemoveEffect();
                        }
                        else
                        {
                            this.speaker[drag.chan].BitmapEffect = null;
                        }
                    }
                } // ! dragging
            } // mouse directly over == false
        }

        private void diagram_MouseMove(object sender, MouseEventArgs e)
        {
            Canvas diagram = sender as Canvas;

            // Position is relative to the canvas, and events at or beyond its right edge are
            // ignored.
            Point p = e.GetPosition(diagram);

            if (p.X >= diagram.Width)
                return;
            if (diagram.IsMouseCaptured)
            {
                // While the canvas holds capture and the left button is down, the horizontal
                // distance from the press point maps linearly onto delay.
                if (e.LeftButton == MouseButtonState.Pressed)
                {
                    double d = (p.X - drag.X);
                    if (d != 0.0)
                    {
                        // max is 0.1 s expressed in the channel's own unit at the current
                        // temperature, the same 100 ms full scale that fDelayMax uses for
                        // positions.
                        float max = Delay.DelayInUnit(0.1f, globaldevicedata.linearraydelay[drag.chan].unit, globaldevicedata.delaytemp);

                        float x_max = (float)(diagram.Width);
                        float icon_size = (float)(this.speaker[0].Source.Width);
                        // The usable track is the canvas width minus one icon width; for example,
                        // with a width of 600, an icon of 40, unit ms and max 100, dragging 56 px
                        // right from 20 ms gives 20 + 56·100/560 = 30 ms.
                        float k = (float)(drag.value + (d * max / (x_max - icon_size)));
                        // Clamping to 0..max keeps both the delay and the icon inside the track.
                        if (k > max)
                            k = max;
                        if (k < 0.0)
                            k = 0.0f;

                        // The shared state is updated first, then sent to the device, then echoed
                        // back into the control before the icon moves and the plot is recomputed.
                        globaldevicedata.linearraydelay[drag.chan].delayvalue = k;
                        DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.LINEARRAYDELAY, drag.chan, 0, ref globaldevicedata.linearraydelay[drag.chan]);
                        delaycontrols[drag.chan].SetDelay(globaldevicedata.linearraydelay[drag.chan].delayvalue);
                        delaycontrols[drag.chan].SetBypass(globaldevicedata.linearraydelay[drag.chan].bypass);

                        UpdateSpeakerPosition(drag.chan);
                        bodeplot.CalculateFilter00(DATATYPE.LINEARRAYDELAY, drag.chan);
                    }
                }
            }
            else
            {
                // When no drag is under way, a left press over the last hovered icon records the
                // start point and delay and captures the mouse, so moves keep arriving after the
                // pointer leaves the icon.
                if (drag.chan > -1 && speaker[drag.chan].IsMouseOver)
                {
                    if (e.LeftButton == MouseButtonState.Pressed)
                    {
                        diagram.Cursor = Cursors.Hand;
                        drag.X = p.X;
                        drag.value = globaldevicedata.linearraydelay[drag.chan].delayvalue;
                        diagram.CaptureMouse();
                    }
                }
            }
        }
        /// <summary>
        /// Converts the channel delay to ms at the current temperature and places the icon in
        /// proportion along the width minus one icon width; for example, a width of 600, an icon of
        /// 40 and 50 ms give a left of 50/100·560 = 280.
        /// </summary>
        private void UpdateSpeakerPosition(int c)
        {
            if (globaldevicedata == null)
                return;
            float mslin = Delay.DelayInMS(globaldevicedata.linearraydelay[c].delayvalue, globaldevicedata.linearraydelay[c].unit, globaldevicedata.delaytemp);
            double x_max = (double)(diagram.Width - this.speaker[0].Source.Width);
            Canvas.SetLeft(speaker[c], mslin/fDelayMax * x_max);
        }
        /// <summary>
        /// Ends a drag only if the canvas holds capture: it releases capture, removes the
        /// highlight, restores the white label text and snaps the icon to the stored delay.
        /// </summary>
        private void MouseButtonUp()
        {
            if (diagram.IsMouseCaptured)
            {
                diagram.ReleaseMouseCapture();
                diagram.Cursor = Cursors.Arrow;
                bool isXP = Environment.OSVersion.Platform == PlatformID.Win32NT && Environment.OSVersion.Version.Major >= 6;
                if (isXP)
                {
                    if (this.speaker[drag.chan].BitmapEffect == null)
                    {
                        RemoveEffect();
                    }
                    else
                    {
                        this.speaker[drag.chan].BitmapEffect = null;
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
        /// <summary>
        /// Handles a parameter change raised by a DelayControl, whose Tag gives the channel index.
        /// </summary>
        private void delay_Parameter(object sender, RoutedEventArgs e)
        {
            DelayParameterEventArgs args = e as DelayParameterEventArgs;
            DelayControl change = sender as DelayControl;
            int i = int.Parse(change.Tag.ToString());

            // The icon image is reloaded only when bypass actually changes, so a plain delay edit
            // leaves it alone.
            if (globaldevicedata.linearraydelay[i].bypass != args.delay.bypass)
            {
                globaldevicedata.linearraydelay[i].bypass = args.delay.bypass;
                string s;
                if (args.delay.bypass == true)
                {
                    s = bypassimageuri;
                }
                else
                {
                    s = uri[i];
                }
                speaker[i].Source = new System.Windows.Media.Imaging.BitmapImage(new Uri(s));
            }
            // Value and unit come from the control, and after the write the stored values are
            // pushed back into the control so it shows what was stored.
            globaldevicedata.linearraydelay[i].delayvalue = args.delay.delayvalue;
            globaldevicedata.linearraydelay[i].unit = args.delay.unit;
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.LINEARRAYDELAY, i, 0, ref globaldevicedata.linearraydelay[i]);
            delaycontrols[i].SetDelay(globaldevicedata.linearraydelay[i].delayvalue);
            delaycontrols[i].SetBypass(globaldevicedata.linearraydelay[i].bypass);
            UpdateSpeakerPosition(i);
            bodeplot.CalculateFilter00(DATATYPE.LINEARRAYDELAY, i);
        }
        /// <summary>
        /// Timer callback that first reads the device temperature: mr carries the current value as
        /// raw float bits in lParam, and when DeviceMessage returns 1 the reply's bits become the
        /// new temperature.
        /// </summary>
        public int OnTimer(int wParam, int lParam)
        {
            globaldevicedata.mr.request = REQUESTTYPE.READ;
            globaldevicedata.mr.type = MDATATYPE.TYPE_FLOAT;
            globaldevicedata.mr.idc = globaldevicedata.delaytempID;
            // u holds the temperature as a float in fval and is written through ival, which lets
            // Marshal.WriteInt32 place the value in the lParam buffer.
            SingleInt32Union u = new SingleInt32Union();
            u.fval = globaldevicedata.delaytemp;
            Marshal.WriteInt32(globaldevicedata.mr.lParam, u.ival);
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr) == 1)
            {
                u.ival = Marshal.ReadInt32(globaldevicedata.mr.lParam);
                globaldevicedata.delaytemp = u.fval;
                temp(u.fval);
                SetAllDelays();
            };

            string s;
            // Only an lParam that differs from the last one reloads the unit, delay, bypass state,
            // icon and position of all six channels.
            if (this.fingerprint != lParam)
            {
                fingerprint = lParam;
                for (int i = 0; i < 6; i++)
                {
                    delaycontrols[i].SetUnit(globaldevicedata.linearraydelay[i].unit);
                    delaycontrols[i].SetDelay(globaldevicedata.linearraydelay[i].delayvalue);
                    delaycontrols[i].SetBypass(globaldevicedata.linearraydelay[i].bypass);
                    if (globaldevicedata.linearraydelay[i].bypass == true)
                    {
                        s = bypassimageuri;
                    }
                    else
                    {
                        s = uri[i];
                    }
                    speaker[i].Source = new System.Windows.Media.Imaging.BitmapImage(new Uri(s));
                    UpdateSpeakerPosition(i);

                    // enable_events is cleared so that setting delayunit here does not start a
                    // conversion and write-back.
                    enable_events = false;
                    delayunit.SelectedIndex = (int)globaldevicedata.linearraydelay[i].unit;
                    SetTempValue();
                    SetAllDelays();
                    enable_events = true;
                }
            }
            return 0;
        }
        /// <summary>
        /// Shows the stored Celsius temperature rounded to whole degrees, converted when tempunit
        /// index 1 is selected; for example, 20 °C is shown as 68 °F (20·1.8+32).
        /// </summary>
        private void SetTempValue()
        {
            if (tempunit.SelectedIndex == 0)
            {
                this.tempvalue.Text = String.Format("{0} °C", Math.Round(globaldevicedata.delaytemp, 0));
            }
            else
            {
                this.tempvalue.Text = String.Format("{0} °F", Math.Round((globaldevicedata.delaytemp * 1.8) + 32, 0));
            }
        }
        /// <summary>
        /// The unit combo box follows channel 0, and each control then receives its own channel's
        /// full parameter set.
        /// </summary>
        private void SetAllDelays()
        {
            delayunit.SelectedIndex = (int)globaldevicedata.linearraydelay[0].unit;
            for (int ch = 0; ch < 6; ++ch)
            {
                this.delaycontrols[ch].SetParameter(ref globaldevicedata.linearraydelay[ch]);
            }
        }
        /// <summary>
        /// Moves every channel to the selected unit while keeping the same time: the value goes to
        /// ms using oldtemp, then ms/1000 goes into the new unit at the current temperature. It
        /// must run before SetAllDelays and WriteAllDelays so that both see the converted values.
        /// </summary>
        private void UpdateDelayParameter(float oldtemp)
        {
            DELAYUNIT newunit = (DELAYUNIT)delayunit.SelectedIndex;
            for (int i = 0; i < 6; ++i)
            {
                float ms = Delay.DelayInMS(globaldevicedata.linearraydelay[i].delayvalue, globaldevicedata.linearraydelay[i].unit, oldtemp);
                globaldevicedata.linearraydelay[i].unit = newunit;
                globaldevicedata.linearraydelay[i].delayvalue = Delay.DelayInUnit(ms/1000.0f, newunit, globaldevicedata.delaytemp);
            }
        }
        private void WriteAllDelays()
        {
            for (int ch = 0; ch < 6; ++ch)
            {
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.LINEARRAYDELAY, ch, 0, ref globaldevicedata.linearraydelay[ch]);
            }
        }
        /// <summary>
        /// Writes the stored temperature to the device in the same float-bits format that OnTimer
        /// reads; when DeviceMessage returns 1, the device's reply replaces the stored value and
        /// its text, and all controls are refreshed.
        /// </summary>
        private void WriteDelayTemp()
        {
            globaldevicedata.mr.request = REQUESTTYPE.WRITE;
            globaldevicedata.mr.type = MDATATYPE.TYPE_FLOAT;
            globaldevicedata.mr.idc = globaldevicedata.delaytempID;
            SingleInt32Union u = new SingleInt32Union();
            u.fval = globaldevicedata.delaytemp;
            Marshal.WriteInt32(globaldevicedata.mr.lParam, u.ival);
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr) == 1)
            {
                u.ival = Marshal.ReadInt32(globaldevicedata.mr.lParam);
                globaldevicedata.delaytemp = u.fval;
                temp(u.fval);
                SetAllDelays();
            }
        }
        /// <summary>
        /// The order matters: values are converted while the old units are still stored, then the
        /// controls are refreshed, the values are sent to the device, and XAxis gets the new unit.
        /// </summary>
        private void delayunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)
            {
                UpdateDelayParameter(globaldevicedata.delaytemp);
                SetAllDelays();
                WriteAllDelays();
                XAxis.SetDelayUnit = (DELAYUNIT)delayunit.SelectedIndex;
            }
        }
        /// <summary>
        /// Only the text changes here, because the stored temperature always stays in Celsius.
        /// </summary>
        private void tempunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)
            {
                SetTempValue();
            }
        }
        /// <summary>
        /// Pulls a number from display text: it keeps digits, '.', '-' and ',' (turned into '.'),
        /// skips spaces and stops at the first other character, so "21 °C" gives 21 and "-3,5"
        /// gives -3.5. The result is parsed with the invariant culture, and text without digits
        /// fails.
        /// </summary>
        private bool GetTempFromString(ref string s, out float fval)
        {
            fval = 0;
            string sval = "";
            char c;
            foreach(char ch in s)
            {
                c = char.Parse(ch.ToString());
                if ((c >= '0' && c <= '9') || c == '.' || c == ',' || c == '-')
                {
                    if(c == ',')
                    {
                        sval += '.';
                    }
                    else
                    {
                        sval += c;
                    }
                    continue;
                }
                if (c == ' ')
                {
                    continue;
                }
                break;
            }
            return float.TryParse(sval, NumberStyles.Float, CultureInfo.InvariantCulture, out fval);
        }
        /// <summary>
        /// Stores a Celsius temperature and redraws its text, without writing anything to the
        /// device.
        /// </summary>
        private void temp(float val)
        {
             globaldevicedata.delaytemp = val;
             SetTempValue();
         }
        /// <summary>
        /// Steps the shown value down by one displayed degree, converts °F back to °C, clamps the
        /// result to −20..60 °C, then stores it and writes it; for example, 68 °F becomes 67 °F,
        /// which is (67−32)·5/9 ≈ 19.4 °C. If the text cannot be parsed, the stored value is shown
        /// again unchanged.
        /// </summary>
        private void tempvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            float oldval;
            string s = tempvalue.Text;
            if (GetTempFromString(ref s, out oldval))
            {
                float newtemp = oldval - 1;
                if (tempunit.SelectedIndex == 1)
                {
                    newtemp = ((newtemp - 32) * (5.0f / 9.0f));
                }
                if(newtemp < -20)
                {
                    newtemp = -20;
                }else if(newtemp > 60)
                {
                    newtemp = 60;
                }
                temp(newtemp);
                WriteDelayTemp();
                return;
            }
            temp(globaldevicedata.delaytemp);
         }
         /// <summary>
         /// Works like ValueDown but steps one degree up, so 60 °C becomes 61 and is clamped back
         /// to 60.
         /// </summary>
         private void tempvalue_ValueUp(object sender, RoutedEventArgs e)
         {
            float oldval;
            string s = tempvalue.Text;
            if (GetTempFromString(ref s, out oldval))
            {
                float newtemp = oldval + 1;
                if (tempunit.SelectedIndex == 1)
                {
                    newtemp = ((newtemp - 32) * (5.0f / 9.0f));
                }
                if (newtemp < -20)
                {
                    newtemp = -20;
                }
                else if (newtemp > 60)
                {
                    newtemp = 60;
                }
                temp(newtemp);
                WriteDelayTemp();
                return;
            }
            temp(globaldevicedata.delaytemp);
        }
         /// <summary>
         /// Reads the typed text as a value in the displayed unit and applies the same conversion
         /// and clamp, so "-25" entered in °C is stored as −20.
         /// </summary>
         private void tempvalue_ValueChanged(object sender, RoutedEventArgs e)
         {
            float fval;
            string s = tempvalue.Text;
            if (GetTempFromString(ref s, out fval))
            {
                if (tempunit.SelectedIndex == 1)
                {
                    fval = ((fval - 32) * (5.0f / 9.0f));
                }
                if (fval < -20)
                {
                    fval = -20;
                }
                else if (fval > 60)
                {
                    fval = 60;
                }
                temp(fval);
                WriteDelayTemp();
                return;
            }
            temp(globaldevicedata.delaytemp);
        }

        /// <summary>
        /// Drops the edit by showing the stored temperature again.
        /// </summary>
        private void tempvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            temp(globaldevicedata.delaytemp);
        }
    }
}
