/*
 * Shows two master delay channels as speaker images on a canvas, each placed left to right by its
 * delay in milliseconds, and lets the user change a delay by dragging the image or through the
 * matching DelayControl. Each change is stored in globaldevicedata.masterdelay, written to the
 * device with DeviceInterface.DeviceMessage, and followed by a Bode plot recalculation. A
 * temperature, read from the device on every OnTimer call and editable in °C or °F, is passed to
 * every delay unit conversion. The drag record holds the channel under the mouse plus the start X
 * and start value of a drag, and enable_events stops the unit combo handlers from reacting to
 * SelectedIndex changes made in code. globaldevicedata and bodeplot must be assigned before the
 * handlers that use them run.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Effects;
using System.Windows.Media.Imaging;

namespace DSPControllerUI
{
    public partial class MasterDelayWindow : UserControl
    {
        /// <summary>
        /// Shared device state. Loaded skips setup when it is null, but most handlers dereference
        /// it without a check.
        /// </summary>
        public DEVICE           globaldevicedata;
        /// <summary>
        /// Last lParam passed to OnTimer; the full per-channel refresh runs only when this value
        /// changes.
        /// </summary>
        private int             fingerprint = 0;
        public Bodeplot         bodeplot = null;
        /// <summary>
        /// Full scale of the canvas in milliseconds, used by UpdateSpeakerPosition.
        /// diagram_MouseMove declares a local of the same name that hides it.
        /// </summary>
        private float           fDelayMax = 1000;
        /// <summary>
        /// chan is the hovered or dragged channel, or -1 for none; X and value are captured when a
        /// drag starts.
        /// </summary>
        private DragOperation   drag = new DragOperation();
        /// <summary>
        /// delaycontrols, speaker and uri are parallel arrays indexed by channel 0 or 1.
        /// </summary>
        private DelayControl[]  delaycontrols = new DelayControl[2];
        private Image[]         speaker = new Image[2];
        private string[]        uri = new string[2];
        private string          bypassimageuri = "pack://application:,,,/DSPControllerUI;component/images/speakergray.png";
        /// <summary>
        /// While false, the unit combo handlers ignore SelectionChanged, so setting SelectedIndex
        /// in code does not convert or write delays.
        /// </summary>
        private bool            enable_events;

        public MasterDelayWindow()
        {
            this.InitializeComponent();
            drag.tag = -1;
            drag.chan = -1;
            delaycontrols[0] = delay1;
            delaycontrols[1] = delay2;
            uri[0] = "pack://application:,,,/DSPControllerUI;component/images/speakergreen.png";
            uri[1] = "pack://application:,,,/DSPControllerUI;component/images/speakerorange.png";
            speaker[0] = SpeakerGreen;
            speaker[1] = SpeakerYellow;
            // Only channel 1's image is set here; Loaded and OnTimer set both images from the
            // bypass state.
            speaker[1].Source = new BitmapImage(new Uri(uri[1]));
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Label styles are applied before the null check, so they are set even when no device
            // data is attached.
            delaycontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle");
            delaycontrols[1].channellabel.Style = (Style)FindResource("OrangeLabelStyle");

            if (globaldevicedata == null)
                return;

            // set speakers states
            for (int c = 0; c < 2; c++)
            {
                // A bypassed channel shows the shared gray image instead of its own colour.
                if (globaldevicedata.masterdelay[c].bypass)
                    speaker[c].Source = new BitmapImage(new Uri(bypassimageuri));
                else
                    speaker[c].Source = new BitmapImage(new Uri(uri[c]));
            }

            // Events are suppressed so resetting both combos to index 0 does not trigger a unit
            // conversion and device write.
            enable_events = false;
            tempunit.SelectedIndex = 0;
            delayunit.SelectedIndex = 0;
            enable_events = true;
        }

        private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Positions scale with the canvas width, so nothing is laid out until the width is
            // positive.
            if (e.NewSize.Width > 0 && globaldevicedata != null)
            {
                for (int c = 0; c < 2; c++)
                {
                    UpdateSpeakerPosition(c);
                    delaycontrols[c].SetParameter(ref globaldevicedata.masterdelay[c]);
                }
            }
        }

        private void diagram_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (globaldevicedata == null)
                return;
            // Uses the explicit Width property; if it is unset it is NaN, the comparison is false,
            // and the refresh is skipped.
            if ((bool)e.NewValue == true && diagram.Width > 0)
            {
                for (int c = 0; c < 2; c++)
                {
                    UpdateSpeakerPosition(c);
                    delaycontrols[c].SetParameter(ref globaldevicedata.masterdelay[c]);
                }
            }
        }

        /// <summary>
        /// White glow with zero depth around the image of drag.chan, so drag.chan must be set
        /// before this call.
        /// </summary>
        private void AddEffect()
        {
            DropShadowEffect effect = new DropShadowEffect();
            effect.Color         = Colors.White;
            effect.ShadowDepth  = 0;
            effect.BlurRadius    = 6;
            speaker[drag.chan].Effect = effect;
        }

        private void RemoveEffect()
        {
            // Indexes with drag.chan, so it must not be -1 here.
            speaker[drag.chan].Effect = null;
        }
        /// <summary>
        /// Hover handler for the speaker images; each image's Tag holds its channel index. The glow
        /// is used only on Win32NT with major version 6 or higher.
        /// </summary>
        private void diagram_IsMouseDirectlyOverChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            Image image = sender as Image;

            int     index = int.Parse(image.Tag.ToString());
            OperatingSystem os = Environment.OSVersion;
            bool vista7 = (os.Platform == PlatformID.Win32NT && os.Version.Major >= 6);

            if ((bool)e.NewValue == true)
            {
                speaker[index].Cursor = Cursors.Hand;
                delaycontrols[index].channellabel.Foreground = new SolidColorBrush(Colors.Black);
                if (index == 1)
                    delaycontrols[index].channellabel.Style = (Style)FindResource("OrangeLabelStyle");
                else
                    delaycontrols[index].channellabel.Style = (Style)FindResource("GreenLabelStyle");
                if (index == 0)
                    new SolidColorBrush(Color.FromArgb(0xff, 0x03, 0xfe, 0x03));
                else
                    new SolidColorBrush(Color.FromArgb(0xff, 0xfe, 0xcc, 0x03));

                // Storing the hovered channel arms the drag; diagram_MouseMove starts a drag only
                // when drag.chan is not -1.
                drag.chan = index;

                if (vista7)
                    AddEffect();
            }
            else
            {
                // While the canvas holds mouse capture, leaving the image is ignored so the drag
                // keeps its channel when the pointer moves faster than the image.
                if (diagram.IsMouseCaptured == false)
                {
                    delaycontrols[index].channellabel.Foreground = new SolidColorBrush(Colors.White);

                    if (vista7)
                    {
                        // Clears Effect through RemoveEffect when no BitmapEffect is set;
                        // otherwise only the BitmapEffect is cleared.
                        if (speaker[drag.chan].BitmapEffect == null)
                            RemoveEffect();
                        else
                            speaker[drag.chan].BitmapEffect = null;
                    }
                    drag.chan = -1;
                }
            }
        }

        /// <summary>
        /// Works in two phases: without capture, a pressed left button over a hovered channel
        /// starts a drag; with capture, each move recomputes that channel's delay from the
        /// horizontal distance moved since the start.
        /// </summary>
        private void diagram_MouseMove(object sender, MouseEventArgs e)
        {
            Canvas c = sender as Canvas;

            Point p = e.GetPosition(c);

            if (diagram.IsMouseCaptured == true)
            {
                if (e.LeftButton == MouseButtonState.Pressed)
                {
                    double deltaX = p.X - drag.X;

                    if (deltaX != 0)
                    {
                        //get maximum delay for current unit
                        float fDelayMax = (float)DSP.Delay.DelayInUnit(1f, globaldevicedata.masterdelay[drag.chan].unit, globaldevicedata.delaytemp);
                        double imageWidth = diagram.Width;
                        double width = speaker[0].Source.Width;
                        // The start value plus the distance scaled to the track width. Example:
                        // canvas 600, image 100, track 500, full scale 1000, start 200, moved 50
                        // px right: 200 + 50 × 1000 / 500 = 300.
                        float value = (float)(drag.value + ((deltaX * fDelayMax) / (imageWidth - width)));

                        // limit to min and max
                        if (value > fDelayMax)
                            value = fDelayMax;
                        else if (value < 0)
                            value = 0;

                        globaldevicedata.masterdelay[drag.chan].delayvalue = value;

                        // The whole channel struct is sent on every move that changes X, not only
                        // when the drag ends.
                        DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.MASTERDELAY, drag.chan, 0, ref globaldevicedata.masterdelay[drag.chan]);

                        // Echoes the clamped value back into the channel's DelayControl.
                        delaycontrols[drag.chan].SetDelay(globaldevicedata.masterdelay[drag.chan].delayvalue);
                        delaycontrols[drag.chan].SetBypass(globaldevicedata.masterdelay[drag.chan].bypass);

                        UpdateSpeakerPosition(drag.chan);

                        bodeplot.CalculateFilter00(DATATYPE.MASTERDELAY, drag.chan);
                    }
                }
            }
            else
            {
                // Starting a drag records the pointer X and the current delay, so later moves are
                // relative and do not jump to the pointer.
                if (drag.chan > -1 && e.LeftButton == MouseButtonState.Pressed)
                {
                    diagram.Cursor = Cursors.Hand;
                    drag.X = p.X;
                    drag.value = globaldevicedata.masterdelay[drag.chan].delayvalue;
                    diagram.CaptureMouse();
                }
            }
        }

        /// <summary>
        /// Left edge = ms / fDelayMax × (canvas width − image width). Example: 250 ms, canvas 600,
        /// image 100: 0.25 × 500 = 125. Channel 0's image width is used for both channels.
        /// </summary>
        private void UpdateSpeakerPosition(int c)
        {
            if (globaldevicedata == null)
                return;

            float ms = DSP.Delay.DelayInMS(globaldevicedata.masterdelay[c].delayvalue, globaldevicedata.masterdelay[c].unit, globaldevicedata.delaytemp);
            double imageWidth = diagram.Width;
            double width = speaker[0].Source.Width;
            Canvas.SetLeft(speaker[c], ms / fDelayMax * (imageWidth - width));
        }

        private void MouseButtonUp()
        {
            // Runs only when a drag holds capture; a plain click without a drag changes nothing.
            if (diagram.IsMouseCaptured)
            {
                diagram.ReleaseMouseCapture();
                diagram.Cursor = Cursors.Arrow;

                OperatingSystem os = Environment.OSVersion;
                bool vista7 = (os.Platform == PlatformID.Win32NT && os.Version.Major >= 6);

                if (vista7)
                {
                    if (speaker[drag.chan].BitmapEffect == null)
                        RemoveEffect();
                    else
                        speaker[drag.chan].BitmapEffect = null;
                }
                delaycontrols[drag.chan].channellabel.Foreground = new SolidColorBrush(Colors.White);
                speaker[drag.chan].Cursor = Cursors.Hand;

                UpdateSpeakerPosition(drag.chan);
                // If the pointer is still over the image, drag.chan stays set so a new drag can
                // start without leaving and re-entering.
                if (!speaker[drag.chan].IsMouseDirectlyOver)
                    drag.chan = -1;
            }
        }
        private void diagram_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            MouseButtonUp();
        }

        /// <summary>
        /// Raised by a DelayControl whose Tag holds its channel index. Bypass, unit and value are
        /// copied into the device data, written, then echoed back to the control and the canvas.
        /// </summary>
        private void delay_Parameter(object sender, RoutedEventArgs e)
        {
            DelayParameterEventArgs ourargs = e as DelayParameterEventArgs;
            DelayControl delay = sender as DelayControl;

            // get the channel
            int c = int.Parse(delay.Tag.ToString());

            // check for bypass change and update speaker image
            if (globaldevicedata.masterdelay[c].bypass != ourargs.delay.bypass)
            {
                globaldevicedata.masterdelay[c].bypass = ourargs.delay.bypass;
                string uri;

                if (ourargs.delay.bypass == true)
                    uri = bypassimageuri;
                else
                    uri = this.uri[c];
                speaker[c].Source = new BitmapImage(new Uri(uri));
            }
            globaldevicedata.masterdelay[c].unit = ourargs.delay.unit;
            globaldevicedata.masterdelay[c].delayvalue = ourargs.delay.delayvalue;
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.MASTERDELAY, c, 0, ref globaldevicedata.masterdelay[c]);

            delaycontrols[c].SetDelay(globaldevicedata.masterdelay[c].delayvalue);
            delaycontrols[c].SetBypass(globaldevicedata.masterdelay[c].bypass);

            UpdateSpeakerPosition(c);

            bodeplot.CalculateFilter00(DATATYPE.MASTERDELAY, c);
        }

        // update stuff 
        public int OnTimer(int wParam, int lParam)
        {
            // read temp sensor
            globaldevicedata.mr.request = REQUESTTYPE.READ;
            // Prepares a temperature read: lParam points to an unmanaged 4-byte buffer that
            // carries the float as its Int32 bit pattern through SingleInt32Union.
            globaldevicedata.mr.type = MDATATYPE.TYPE_FLOAT;
            globaldevicedata.mr.idc = globaldevicedata.delaytempID;

            SingleInt32Union u;
            u = new SingleInt32Union();
            u.fval = globaldevicedata.delaytemp;

            System.Runtime.InteropServices.Marshal.WriteInt32(globaldevicedata.mr.lParam, u.ival);

            // Only a return of 1 counts as success; the value the device puts in the buffer then
            // becomes the new temperature.
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr) == 1)
            {
                u.ival = System.Runtime.InteropServices.Marshal.ReadInt32(globaldevicedata.mr.lParam);
                globaldevicedata.delaytemp = u.fval;
                temp(u.fval);
                // Saves and restores the flag, so refreshing controls here does not re-enable
                // events that a caller had turned off.
                bool events = enable_events;
                enable_events = false;
                SetAllDelays();
                enable_events = events;
            }

            // Both channels are fully refreshed only when the fingerprint passed in lParam differs
            // from the last one.
            if (fingerprint == lParam)
                return 0;
            fingerprint = lParam;

            for (int c = 0; c < 2; c++)
            {
                delaycontrols[c].SetDelay(globaldevicedata.masterdelay[c].delayvalue);
                delaycontrols[c].SetBypass(globaldevicedata.masterdelay[c].bypass);
                string uri;

                if (globaldevicedata.masterdelay[c].bypass == true)
                    uri = bypassimageuri;
                else
                    uri = this.uri[c];
                speaker[c].Source = new BitmapImage(new Uri(uri));

                UpdateSpeakerPosition(c);

                enable_events = false;
                // SetAllDelays below sets the combo back to channel 0's unit, so channel 0's unit
                // is what the combo shows.
                delayunit.SelectedIndex = (int)(globaldevicedata.masterdelay[c].unit);

                SetTempValue();
                SetAllDelays();

                // Events end up enabled after the loop whatever their state before.
                enable_events = true;
            }

            return 0;
        }

        /// <summary>
        /// Shows the temperature rounded to whole degrees; °F = °C × 1.8 + 32, e.g. 25 °C shows as
        /// 77 °F.
        /// </summary>
        private void SetTempValue()
        {
            if (tempunit.SelectedIndex == 0)
                tempvalue.Text = Math.Round(globaldevicedata.delaytemp,0) + " °C";
            else
                tempvalue.Text = Math.Round(globaldevicedata.delaytemp * 1.8 + 32,0) + " °F";
        }

        /// <summary>
        /// The unit combo always follows channel 0's unit.
        /// </summary>
        private void SetAllDelays()
        {
            delayunit.SelectedIndex = (int)(globaldevicedata.masterdelay[0].unit);

            for (int c = 0; c < 2; c++)
                delaycontrols[c].SetParameter(ref globaldevicedata.masterdelay[c]);
        }

        /// <summary>
        /// Converts each channel from its own unit at oldtemp into milliseconds, then into the
        /// combo's unit at the current temperature, so the delay time is kept while the unit
        /// changes.
        /// </summary>
        private void UpdateDelayParameter(float oldtemp)
        {
            var unit = (DSP.DELAYUNIT)delayunit.SelectedIndex;

            for (int c = 0; c < 2; c++)
            {
                // calc new delay in ms
                float ms = DSP.Delay.DelayInMS(globaldevicedata.masterdelay[c].delayvalue, globaldevicedata.masterdelay[c].unit, oldtemp);
                // set new unit in channel parameter
                globaldevicedata.masterdelay[c].unit = unit;
                // calc value in new unit
                globaldevicedata.masterdelay[c].delayvalue = DSP.Delay.DelayInUnit(ms / 1000, unit, globaldevicedata.delaytemp);
            }
        }

        /// <summary>
        /// Sends both channels' structs to the device, channel 0 then channel 1.
        /// </summary>
        private void WriteAllDelays()
        {
            for (int c = 0; c < 2; c++)
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.MASTERDELAY, c, 0, ref globaldevicedata.masterdelay[c]);
        }

        /// <summary>
        /// Same buffer exchange as the read in OnTimer but as a WRITE; on success the value
        /// returned by the device replaces the stored temperature and the delays are redisplayed.
        /// </summary>
        private void WriteDelayTemp()
        {
            globaldevicedata.mr.request = REQUESTTYPE.WRITE;
            globaldevicedata.mr.type = MDATATYPE.TYPE_FLOAT;
            globaldevicedata.mr.idc = globaldevicedata.delaytempID;
            SingleInt32Union u;
            u = new SingleInt32Union();
            u.fval = globaldevicedata.delaytemp;
            System.Runtime.InteropServices.Marshal.WriteInt32(globaldevicedata.mr.lParam, u.ival);

            // now send to device
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr) == 1)
            {
                u.ival = System.Runtime.InteropServices.Marshal.ReadInt32(globaldevicedata.mr.lParam);
                globaldevicedata.delaytemp = u.fval;
                temp(u.fval);
                SetAllDelays();
            }
        }
        private void delayunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Converts and writes only for user changes; changes made in code run with
            // enable_events false.
            if (enable_events)
            {
                UpdateDelayParameter(globaldevicedata.delaytemp);
                SetAllDelays();
                WriteAllDelays();
                // Keeps the Bode plot's delay axis in the newly chosen unit.
                XAxis.SetDelayUnit = (DSP.DELAYUNIT)delayunit.SelectedIndex;
            }
        }
        private void tempunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)
                SetTempValue();
        }

        /// <summary>
        /// Collects digits, '.', ',' and '-', turning ',' into '.', skips spaces and stops at the
        /// first other character. Example: "23,5 °C" gives "23.5" and stops at '°', giving 23.5.
        /// Empty or malformed text fails the parse.
        /// </summary>
        private bool GetTempFromString(ref string s, out float fval)
        {
            fval = 0;
            string buffer = "";

            foreach (char c in s)
            {
                if ((c >= '0' && c <= '9') || c == '.' || c == ',' || c == '-')
                {
                    if (c == ',')
                        buffer += '.';
                    else
                        buffer += c;
                }
                else
                {
                    if (c != ' ')
                        break;
                }
            }
            if (float.TryParse(buffer, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out fval))
                return true;
            return false;
        }

        /// <summary>
        /// Only stores and redisplays the temperature; writing to the device is left to
        /// WriteDelayTemp.
        /// </summary>
        private void temp(float val)
        {
            globaldevicedata.delaytemp = val;
            SetTempValue();
        }

        private void tempvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = tempvalue.Text;

            if (GetTempFromString(ref s, out fval))
            {
                // convert to ° Celcius
                fval--;
                if (tempunit.SelectedIndex == 1)
                    fval = (fval - 32) * (5f / 9f);

                // limit range to -20 ... +60 C
                if (fval < -20)
                    fval = -20;
                else
                    if (fval > 60)
                        fval = 60;
                // The clamped Celsius value is shown first, then written; on success the device's
                // returned value replaces it.
                temp(fval);
                WriteDelayTemp();
            }
            else
                temp(globaldevicedata.delaytemp);
        }
        private void tempvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = tempvalue.Text;

            if (GetTempFromString(ref s, out fval))
            {
                // convert to ° Celcius
                fval++;
                if (tempunit.SelectedIndex == 1)
                    fval = (fval - 32) * (5f / 9f);

                // limit range to -20 ... +60 C
                if (fval < -20)
                    fval = -20;
                else
                    if (fval > 60)
                        fval = 60;
                temp(fval);
                WriteDelayTemp();
            }
            else
                temp(globaldevicedata.delaytemp);
        }
        /// <summary>
        /// Applies typed text without a step; e.g. "100" in °C is clamped to 60 before being
        /// written.
        /// </summary>
        private void tempvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            float fval;
            string s = tempvalue.Text;

            if (GetTempFromString(ref s, out fval))
            {
                // convert to ° Celcius
                if (tempunit.SelectedIndex == 1)
                    fval = (fval - 32) * (5f / 9f);

                // limit range to -20 ... +60 C
                if (fval < -20)
                    fval = -20;
                else
                    if (fval > 60)
                        fval = 60;

                temp(fval);
                WriteDelayTemp();
            }
            else
                temp(globaldevicedata.delaytemp);
        }

        /// <summary>
        /// Discards the edit by redisplaying the stored temperature; nothing is sent to the device.
        /// </summary>
        private void tempvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            temp(globaldevicedata.delaytemp);
        }
    }
}
