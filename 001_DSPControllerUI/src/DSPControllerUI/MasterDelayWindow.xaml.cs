/*
 * A WPF control for one master delay channel, set either by dragging a speaker image across the
 * diagram canvas or through a DelayControl, plus a temperature field that feeds the delay unit
 * conversions. Each change goes into the shared globaldevicedata (masterdelay and delaytemp). When
 * hdev is nonzero it is also sent to the native library through fnPtrCommand or fnFloatCommand,
 * then mirrored on the DelayControl, the speaker position and the bode plot. A drag works in
 * steps: hovering a speaker stores its channel in drag.chan, the first move with the left button
 * down captures the mouse and records the start point, later moves turn pixels into delay, and
 * button-up releases the capture. globaldevicedata and bodeplot must be assigned before the
 * handlers that use them run.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Media.Effects;
using System.Runtime.InteropServices;

namespace DSPControllerUI
{
    public partial class MasterDelayWindow : UserControl
    {
        [DllImport("RCM28DSPUI.dll", CallingConvention = CallingConvention.StdCall)]
        static extern int fnPtrCommand(Int64 h, CMD cmd, int c, int idx, ref DSP.MDELAY ptr);
        [DllImport("RCM28DSPUI.dll", CallingConvention = CallingConvention.StdCall)]
        static extern int fnFloatCommand(Int64 h, CMD cmd, int c, int idx, float val);

 
        /// <summary>
        /// Full-scale delay in milliseconds, used by UpdateSpeakerPosition so that the right edge
        /// of the track means 1000 ms.
        /// </summary>
        private float fDelayMax = 1000.0F;

        /// <summary>
        /// Holds drag state: chan is the channel under the pointer (-1 for none), and X and value
        /// are the pointer X and delay recorded when a drag starts.
        /// </summary>
        RCM28DSPUINET.DragOperation drag = new RCM28DSPUINET.DragOperation();
        public DEVICE globaldevicedata;
        private int fingerprint;
        /// <summary>
        /// Remembers the selected temperature unit index so SetDelayOptions can restore it.
        /// </summary>
        private int tu;
        DelayControl[] delaycontrols = new DelayControl[1];
        Image[] speaker = new Image[1];
        string[] uri = new string[1];
        /// <summary>
        /// Gray speaker image shown instead of the channel's own image while the channel is
        /// bypassed.
        /// </summary>
        string bypassimageuri = string.Format("pack://application:,,,/DSPControllerUI;component/images/speakergray.png");

        public Bodeplot bodeplot;
        /// <summary>
        /// While false, the two combo box handlers do nothing, so setting selections in code does
        /// not convert or rewrite delays.
        /// </summary>
        private bool enable_events = false;

 
        public MasterDelayWindow()
        {
            InitializeComponent();

            drag.tag = -1;
            drag.chan = -1;
            // setup array of controls
            delaycontrols[0] = delay1;
            speaker[0] = SpeakerGreen;
            // Green image for channel 0; delay_Parameter and SetDelay switch back to this entry
            // when bypass is turned off.
            uri[0] = (string.Format("pack://application:,,,/DSPControllerUI;component/images/speakergreen.png"));
 
            // assign the speakers onto the canvas
            for (int k = 0; k < 1; k++ )
            {
                try
                {
                    speaker[k].Source = new BitmapImage(new Uri(uri[k]));
                }
                catch (SystemException)
                {
                    // If the image cannot be loaded, the speaker is left without a source and the
                    // loop moves on.
                    continue;
                }
            }
        }

        public void SetDelayOptions()
        {
            // Switching events off stops delayunit_SelectionChanged from converting and writing
            // the stored delays just because the index was set here.
            enable_events = false;
            tempunit.SelectedIndex = tu;
            // With no device data yet, the unit box falls back to index 0.
            delayunit.SelectedIndex = (globaldevicedata == null) ? 0 : (int)globaldevicedata.masterdelay[0].unit;
            enable_events = true;
        }

 
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            delaycontrols[0].channellabel.Style = (Style)(this.FindResource("GreenLabelStyle"));

            SetDelayOptions();
            // Shows the stored delay and bypass state of channel 0 once the control is loaded;
            // SetDelay returns early if globaldevicedata is still null.
            SetDelay(0);
        }

        private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
        {
 
        }

        private void diagram_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue)
            {
                // Redraws the temperature text from the stored value in the currently chosen unit
                // each time the diagram becomes visible.
                SetTempValue(globaldevicedata.delaytemp);
            }
        }

        private void AddEffect()
        {
            DropShadowEffect e = new DropShadowEffect();

            e.Color = Colors.White;
            e.ShadowDepth = 0;
            e.BlurRadius = 6;
            // drag.chan must already hold a valid channel index here, so this is called only after
            // it has been set.
            speaker[drag.chan].Effect = e;
        }

        private void RemoveEffect()
        {
            speaker[drag.chan].Effect = null;
        }

        private void diagram_IsMouseDirectlyOverChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            Image gb = sender as Image;
            // The speaker image's Tag holds its channel index as text.
            int t = int.Parse(gb.Tag.ToString());

            bool os;
            // The glow effect is only applied or removed on Windows NT with a major version of 6
            // or higher.
            if (System.Environment.OSVersion.Platform == PlatformID.Win32NT && System.Environment.OSVersion.Version.Major >= 6)
                os = true;  // Vista or Win7
            else
                os = false;

            if ((bool)e.NewValue)
            {
                speaker[t].Cursor = Cursors.Hand;
                delaycontrols[t].channellabel.Foreground = new SolidColorBrush(Colors.Black);
                // Channel 1 would get the orange label; with one channel in the arrays, only index
                // 0 with the green style is reached.
                if (t == 1)
                    delaycontrols[t].channellabel.Style = (Style)(this.FindResource("OrangeLabelStyle"));
                else
                    delaycontrols[t].channellabel.Style = (Style)(this.FindResource("GreenLabelStyle"));

                // Recording the hovered channel is what lets a left-button move on the canvas
                // start a drag.
                drag.chan = t;

               
                if(os)
                    AddEffect();

            }
            else
            {
                // While a drag holds the capture, leaving the speaker keeps the channel and
                // highlight so the drag can go on.
                if (!diagram.IsMouseCaptured)
                {
                    delaycontrols[t].channellabel.Foreground = new SolidColorBrush(Colors.White);
                    if (os)
                    {
                        // A legacy BitmapEffect is cleared if present; otherwise the
                        // DropShadowEffect added by AddEffect is removed.
                        if (speaker[drag.chan].BitmapEffect == null)
                            RemoveEffect();
                        else
                            speaker[drag.chan].BitmapEffect = null;
                    }
                    drag.chan = -1;
                }
            }
        }
 
        private void diagram_MouseMove(object sender, MouseEventArgs e)
        {
            Canvas c = sender as Canvas;
            Point pos = e.GetPosition(c);
            if (diagram.IsMouseCaptured)
            {
                   
                if (e.LeftButton == MouseButtonState.Pressed)
                {
                    double dragdifference = pos.X - drag.X;

                    if (dragdifference != 0)
                    {
                        // The full scale for dragging is one second expressed in the channel's
                        // current unit, at the stored temperature.
                        float fDelayMax = DSP.Delay.DelayInUnit(1.0F, globaldevicedata.masterdelay[drag.chan].unit, globaldevicedata.delaytemp);
                        double canvaswidth = diagram.Width;
                        double imagewidth = speaker[0].Source.Width;

                        // The pixel offset from the start point is scaled by full scale over the
                        // free track width. With a 400-pixel canvas, a 40-pixel image and a full
                        // scale of 1000, dragging 36 pixels adds 36 × 1000 / 360 = 100 to the
                        // start value.
                        float newvalue = (float)(drag.value + ((dragdifference * fDelayMax) / (diagram.Width - speaker[0].Source.Width)));
                        // The result is clamped to the range 0 to full scale, so dragging past
                        // either end pins the speaker at that edge.
                        if (newvalue > fDelayMax)
                            newvalue = fDelayMax;
                        else if (newvalue < 0)
                            newvalue = 0;
                            
                        globaldevicedata.masterdelay[drag.chan].delayvalue = newvalue;

                        // A zero hdev means no device is connected, so only the local data and
                        // display are updated.
                        if (globaldevicedata.hdev != 0)
                        {
                            fnPtrCommand(globaldevicedata.hdev, CMD.MASTERDELAY, drag.chan, 0,
                                         ref globaldevicedata.masterdelay[drag.chan]);
                        }
                    
                        delaycontrols[drag.chan].SetDelay(globaldevicedata.masterdelay[drag.chan].delayvalue);
                        delaycontrols[drag.chan].SetBypass(globaldevicedata.masterdelay[drag.chan].bypass);

                        UpdateSpeakerPosition(drag.chan);
                        // Recomputes the bode plot for the master delay of the dragged channel
                        // after every step.
                        bodeplot.CalculateFilter00(DATATYPE.MASTERDELAY, drag.chan);

                    }
                }
            }
            else
            {
                // The first move with the left button down over a hovered speaker starts the drag:
                // it stores the start X and value, then captures the mouse so later moves arrive
                // here even off the speaker.
                if (drag.chan > -1 && e.LeftButton == MouseButtonState.Pressed)
                {
                    diagram.Cursor = Cursors.Hand;
                    drag.X = pos.X;
                    drag.value = globaldevicedata.masterdelay[drag.chan].delayvalue;
                    this.diagram.CaptureMouse();
                }
            }
         }

        private void UpdateSpeakerPosition(int c)
        {
            if (globaldevicedata == null)
                return;

            // The stored value is turned into milliseconds with the current temperature so the
            // position does not depend on the display unit.
            float value = DSP.Delay.DelayInMS(globaldevicedata.masterdelay[c].delayvalue, globaldevicedata.masterdelay[c].unit, globaldevicedata.delaytemp);
            double a = diagram.Width - speaker[0].Source.Width;
            // Position = ms × free width / 1000. For example, 250 ms on a 360-pixel free track
            // puts the speaker's left edge at 90.
            Canvas.SetLeft(speaker[c], (value * a) / fDelayMax);
        }

        private void MouseButtonUp()
        {
            if (diagram.IsMouseCaptured)
            {
                diagram.ReleaseMouseCapture();
                diagram.Cursor = Cursors.Arrow;

                bool os;
                if (System.Environment.OSVersion.Platform == PlatformID.Win32NT && System.Environment.OSVersion.Version.Major >= 6)
                    os = true;  // Vista or Win7
                else
                    os = false;

                if(os)
                {
                    if (speaker[drag.chan].BitmapEffect == null)
                        RemoveEffect();
                    else
                        speaker[drag.chan].BitmapEffect = null;
                }
                delaycontrols[drag.chan].channellabel.Foreground = new SolidColorBrush(Colors.White);
                speaker[drag.chan].Cursor = Cursors.Hand;

                UpdateSpeakerPosition(drag.chan);
                // drag.chan is kept only if the pointer is still over the speaker, so a new press
                // can start another drag without leaving it first.
                if (!speaker[drag.chan].IsMouseDirectlyOver)
                    drag.chan = -1;
            }
        }

        private void diagram_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            MouseButtonUp();
        }

 
        private void delay_Parameter(object sender, RoutedEventArgs e)
        {
            // The event args carry the full delay setting chosen in the DelayControl; the sender's
            // Tag gives its channel index.
            DelayParameterEventArgs args = e as DelayParameterEventArgs;
            DelayControl bc = sender as DelayControl;
            int d = int.Parse(bc.Tag.ToString());

            // The speaker image is reloaded only when bypass actually changes.
            if (globaldevicedata.masterdelay[d].bypass != args.delay.bypass)
            {
                globaldevicedata.masterdelay[d].bypass = args.delay.bypass;

                string u;
                if (args.delay.bypass)
                {
                    u = bypassimageuri;
                }
                else
                {
                    u = uri[d];
                }
                speaker[d].Source = new BitmapImage(new Uri(u));
            }

            globaldevicedata.masterdelay[d].unit = args.delay.unit;
            globaldevicedata.masterdelay[d].delayvalue = args.delay.delayvalue;

            if (globaldevicedata.hdev != 0)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.MASTERDELAY, d, 0,
                             ref globaldevicedata.masterdelay[d]);
            }

            // The DelayControl is set back from the stored struct so it shows the value that was
            // written.
            delaycontrols[d].SetDelay(globaldevicedata.masterdelay[d].delayvalue);
            delaycontrols[d].SetBypass(globaldevicedata.masterdelay[d].bypass);

            UpdateSpeakerPosition(d);

            bodeplot.CalculateFilter00(DATATYPE.MASTERDELAY, d);
        }

        public void SetTempValue(float f)
        {
            globaldevicedata.delaytemp = f;

            // Index 0 shows Celsius and any other index shows Fahrenheit, for example 20 °C
            // displays as 68 °F. The value is always stored in Celsius.
            if (tempunit.SelectedIndex == 0)
            {
                tempvalue.Text = (Math.Round(globaldevicedata.delaytemp, 0)).ToString() + " °C";
            }
            else
            {
                tempvalue.Text = (Math.Round(globaldevicedata.delaytemp * 1.8 + 32, 0)).ToString() + " °F";
            }
        }

        private void SetAllDelayControls()
        {
            // Sets the unit box from channel 0; when enable_events is true, this can run
            // delayunit_SelectionChanged.
            delayunit.SelectedIndex = (int)globaldevicedata.masterdelay[0].unit;

            for (int c = 0; c < 1; c++)
            {
                delaycontrols[c].SetParameter(ref globaldevicedata.masterdelay[c]);
               
            }
        }

        public void SetDelay(int c)
        {
            if (globaldevicedata == null)
            {
                return;
            }

            delaycontrols[c].SetParameter(ref globaldevicedata.masterdelay[c]);

            string u;
            if (globaldevicedata.masterdelay[c].bypass)
            {
                u = bypassimageuri;
            }
            else
            {
                u = uri[c];
            }
            speaker[c].Source = new BitmapImage(new Uri(u));

            UpdateSpeakerPosition(c);
        }

        private void UpdateDelayValues(float oldtemp)
        {
            // The combo index is cast straight to DELAYUNIT, so the item order must match the enum
            // order.
            DSP.DELAYUNIT newunit = (DSP.DELAYUNIT)delayunit.SelectedIndex;

            for (int c = 0; c < 1; c++)
            {
                // Each value is first turned into milliseconds with its old unit and temperature,
                // then expressed in the new unit at the current temperature, so the actual delay
                // stays the same.
                float ms = DSP.Delay.DelayInMS(globaldevicedata.masterdelay[c].delayvalue, globaldevicedata.masterdelay[c].unit, oldtemp);

                globaldevicedata.masterdelay[c].unit = newunit;
                // DelayInUnit takes seconds here, hence the division by 1000.
                globaldevicedata.masterdelay[c].delayvalue = DSP.Delay.DelayInUnit(ms/1000.0F, newunit, globaldevicedata.delaytemp);

            }
        }

        private void WriteAllDelays()
        {
            for (int c = 0; c < 1; c++)
            {
                if (globaldevicedata.hdev != 0)
                    fnPtrCommand(globaldevicedata.hdev, CMD.MASTERDELAY, c, 0, ref globaldevicedata.masterdelay[c]);

            }
        }

        private void WriteDelayTemp()
        {
            // The display and the delay controls are only refreshed when no device is connected,
            // or when the device accepts the new temperature and returns 1.
            if (globaldevicedata.hdev == 0 || fnFloatCommand(globaldevicedata.hdev, CMD.DELAYTEMP, 0, 0, globaldevicedata.delaytemp) == 1)
            {
                SetTempValue(globaldevicedata.delaytemp);
                // Reloads the delay controls from the stored data after the temperature change is
                // accepted.
                SetAllDelayControls();
            }
        }

        private void delayunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)
            {
                // The order matters: convert while the old unit is still in the structs, then show
                // the result, then send it to the device, then relabel the axis.
                UpdateDelayValues(globaldevicedata.delaytemp);
                SetAllDelayControls();
                WriteAllDelays();

                XAxis.SetDelayUnit = (DSP.DELAYUNIT)delayunit.SelectedIndex;
            }
        }

        private void tempunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)
            {
                // Stores the new index so SetDelayOptions restores this unit later.
                tu = tempunit.SelectedIndex;
                SetTempValue(globaldevicedata.delaytemp);
            }
        }

        private bool GetTempFromString(ref string s, out float fval)
        {
            fval = 0.0F;
            string t = "";
 
            foreach (char c in s)
            {
                // Reading keeps digits, '.', '-' and ',' (a comma becomes '.'), skips spaces, and
                // stops at the first other character. For example, "21 °C" yields "21", and "18,5"
                // yields "18.5".
                if (c >= '0' && c <= '9' || c == '.' || c == ',' || c == '-')
                {
                    if (c == ',')
                        t += '.';
                    else
                        t += c;
                }
                else if (c == ' ')
                {
                    // ignore spaces
                }
                else
                    break;
            }
            // Parsing uses the invariant culture, so '.' is always the decimal point. Empty or
            // malformed text returns false.
            return (float.TryParse(t, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out fval));
        }

        private void tempvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            float f;
            string s = tempvalue.Text;
            if (GetTempFromString(ref s, out f))
            {
                // The step is one degree in the displayed unit and is applied before any
                // Fahrenheit-to-Celsius conversion.
                f--;

                if (tempunit.SelectedIndex == 1)
                    f = (f - 32) * 0.5555556F;

                // The temperature is clamped to −20…60 °C after conversion, whatever unit is
                // shown.
                if (f < -20)
                    f = -20;
                else if (f > 60)
                    f = 60;

                SetTempValue(f);
                WriteDelayTemp();
            }
            else
                SetTempValue(globaldevicedata.delaytemp);
        }

        private void tempvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            float f;
            string s = tempvalue.Text;
            if (GetTempFromString(ref s, out f))
            {
                // Same as ValueDown but one degree up, for example 68 °F becomes 69 °F, which is
                // about 20.56 °C.
                f++;

                if (tempunit.SelectedIndex == 1)
                    f = (f - 32) * 0.5555556F;

                if (f < -20)
                    f = -20;
                else if (f > 60)
                    f = 60;

                SetTempValue(f);
                WriteDelayTemp();
            }
            else
                SetTempValue(globaldevicedata.delaytemp);
        }

        private void tempvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            float f;
            string s = tempvalue.Text;
            if (GetTempFromString(ref s, out f))
            {
                // Text typed in Fahrenheit is converted to Celsius before it is clamped and
                // stored.
                if (tempunit.SelectedIndex == 1)
                    f = (f - 32) * 0.5555556F;

                if (f < -20)
                    f = -20;
                else if (f > 60)
                    f = 60;

                SetTempValue(f);
                // Sends the new temperature to the device; the display and the controls refresh
                // only when the device accepts it or none is connected.
                WriteDelayTemp();
            }
            else
                SetTempValue(globaldevicedata.delaytemp);
        }

        private void tempvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            // Cancelling an edit redraws the stored temperature and leaves the data unchanged.
            SetTempValue(globaldevicedata.delaytemp);
        }
    }
}
