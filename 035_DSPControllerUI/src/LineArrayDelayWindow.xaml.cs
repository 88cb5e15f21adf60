/*
 * Provides a WPF panel for a single line-array delay channel, where a speaker image slides along a
 * canvas so that its horizontal position shows the delay on a 0 to 100 ms scale. Dragging the
 * speaker, or editing the attached DelayControl, updates globaldevicedata.linearraydelay, writes
 * it to the device through DeviceInterface.DeviceMessage, and redraws the control, the speaker
 * position and the Bodeplot. A temperature kept in globaldevicedata.delaytemp is shown in °C or
 * °F, read from the device on every OnTimer call, written back when edited, and used when delays
 * are converted between units. The enable_events flag is lowered around programmatic combo-box
 * changes so the selection handlers ignore them. Most handlers use globaldevicedata and bodeplot
 * without a null check, so the owner must assign both first.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Ink;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Imaging;
using DSP;

namespace DSPControllerUI
{
    /// <summary>
    /// Routed event arguments with no data beyond the routed event itself.
    /// </summary>
    public class XOverBypassEventArgs : RoutedEventArgs
    {
        public XOverBypassEventArgs(RoutedEvent e)
            : base(e)
        {

        }


    }


    /// <summary>
    /// Routed event arguments carrying one XOVEREXPARAMETER value in the public field xover, filled
    /// in by whoever raises the event.
    /// </summary>
    public class XOverParameterEventArgs : RoutedEventArgs
    {
       public XOVEREXPARAMETER xover;
        public XOverParameterEventArgs(RoutedEvent e)
            : base(e)
        {

        }


    }


    /// <summary>
    /// Routed event arguments carrying a FIRHEADER plus bypass, mute and trim values as public
    /// fields.
    /// </summary>
    public class XOverParameterEventArgs2 : RoutedEventArgs
    {

        public FIRHEADER firheader;
        public bool bypass;
        public bool mute;
        public float trim;

        public XOverParameterEventArgs2(RoutedEvent e)
            : base(e)
        {

        }


    }




    public partial class LineArrayDelayWindow : UserControl
    {


        
        /// <summary>
        /// Device state shared with the rest of the program; this panel reads and writes
        /// linearraydelay, delaytemp, delaytempID, hdev and the mr request block in it.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Last lParam seen by OnTimer; if the same value arrives again, the full control refresh
        /// is skipped.
        /// </summary>
        private int fingerprint;
        public Bodeplot bodeplot;
        /// <summary>
        /// While false, the delayunit and tempunit selection handlers do nothing, so setting
        /// SelectedIndex from code does not convert or write delays.
        /// </summary>
        private bool enable_events;

        /// <summary>
        /// Full scale of the speaker track in milliseconds: a speaker at the right end of the track
        /// represents 100 ms.
        /// </summary>
        private float fDelayMax = 100f;
        /// <summary>
        /// drag.chan is the channel under the pointer or being dragged; drag.X and drag.value hold
        /// the pointer X and the delay at the moment the drag began.
        /// </summary>
        private DragOperation drag = new DragOperation();
        /// <summary>
        /// Per-channel arrays, all sized for one channel; speaker, delaycontrols and uri share the
        /// channel index read from the controls' Tag.
        /// </summary>
        private Image[] speaker = new Image[1];
        private DelayControl[] delaycontrols = new DelayControl[1];
        /// <summary>
        /// Image shown instead of the channel's own image while the channel is bypassed.
        /// </summary>
        string bypassimageuri = "pack://application:,,,/DSPControllerUI;component/images/speakergray.png";
        private string[] uri = new string[1];
        

        public LineArrayDelayWindow()
        {

            this.InitializeComponent();
            drag.tag = -1;
            drag.chan = 0;

            delaycontrols[0] = this.delay1;
           
            speaker[0] = this.SpeakerGreen;
            uri[0] = "pack://application:,,,/DSPControllerUI;component/images/speakergreen.png";
            
            // Loads each speaker's normal, not bypassed, image; OnTimer and delay_Parameter swap
            // it later according to bypass.
            for (int i = 0; i < 1; i++)
            {
                speaker[i].Source = new BitmapImage(new Uri(uri[i]));

            }
           

        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {

            delaycontrols[0].channellabel.Style = (Style)this.FindResource("GreenLabelStyle");

            // Selecting index 0 from code would otherwise run delayunit_SelectionChanged, which
            // converts the delays and writes them to the device.
            this.enable_events = false;
            this.tempunit.SelectedIndex = 0;
            this.delayunit.SelectedIndex = 0;
            this.enable_events = true;
            


        }

        /// <summary>
        /// The speaker's pixel position depends on diagram.Width, so every resize recomputes it and
        /// refreshes the control from the stored parameters.
        /// </summary>
        private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (globaldevicedata == null)
            {
                return;
            }
            for (int i = 0; i < 1; i++)
            {
                UpdateSpeakerPosition(i);

                delaycontrols[i].SetParameter(ref globaldevicedata.linearraydelay[i]);

            }
        }

        private void diagram_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (globaldevicedata == null)
            {
                return;
            }

            
            // Only repositions when the canvas becomes visible and has a width; with width 0 there
            // is no usable track to place the speaker on.
            if ((bool)e.NewValue == true && diagram.Width > 0 && globaldevicedata.linearraydelay != null)
            {
                for (int i = 0; i < 1; i++)
                {
                    UpdateSpeakerPosition(i);

                    delaycontrols[i].SetParameter(ref globaldevicedata.linearraydelay[i]);

                }

            }
        }

        /// <summary>
        /// Gives the hovered or dragged speaker a white glow; drag.chan selects which image.
        /// </summary>
        private void AddEffect()
        {
            System.Windows.Media.Effects.DropShadowEffect effect = new System.Windows.Media.Effects.DropShadowEffect();
            effect.Color = System.Windows.Media.Colors.White;
            effect.ShadowDepth = 0;
            effect.BlurRadius = 6;
            speaker[drag.chan].Effect = effect;
        }

        private void RemoveEffect()
        {
            speaker[drag.chan].Effect = null;
        }

        /// <summary>
        /// sender is the speaker Image whose Tag holds its channel number. Hovering highlights the
        /// label and records the channel in drag.chan so that a following MouseMove can start a
        /// drag; leaving undoes the label colour and glow unless a drag holds mouse capture.
        /// </summary>
        private void diagram_IsMouseDirectlyOverChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            Image im = sender as Image;


            int chan = int.Parse(im.Tag.ToString());
            // Effects are only added or removed on Windows NT 6.0 or later.
            bool VistaOrLater = (Environment.OSVersion.Platform == PlatformID.Win32NT) && (Environment.OSVersion.Version.Major >= 6);
            if ((bool)e.NewValue == true)
            {
                SolidColorBrush convertedColor;
                if (chan==0)
                {
                    // Channel 0 gets the bright green that matches its GreenLabelStyle; any other
                    // channel would get white.
                    convertedColor = new SolidColorBrush(System.Windows.Media.Color.FromRgb(3, 254, 3));
                }
                else convertedColor = new SolidColorBrush(System.Windows.Media.Color.FromRgb(255, 255, 255));
                delaycontrols[chan].channellabel.Foreground = new SolidColorBrush(System.Windows.Media.Colors.Black);
                speaker[chan].Cursor = Cursors.Hand;
                delaycontrols[chan].channellabel.Background = convertedColor;
                drag.chan = chan;
                if (VistaOrLater == true)
                    AddEffect();
            }
            else
            {
                // During a drag the pointer can leave the image, so the highlight stays until
                // MouseButtonUp.
                if (diagram.IsMouseCaptured == false)
                {

                    delaycontrols[chan].channellabel.Foreground = new SolidColorBrush(System.Windows.Media.Colors.White);
                    // Clears an old BitmapEffect if one is set, otherwise the DropShadowEffect
                    // from AddEffect.
                    if (VistaOrLater == true)
                        if (speaker[drag.chan].BitmapEffect != null)
                            speaker[drag.chan].BitmapEffect = null;
                        else RemoveEffect();
                }
            }
        }

        /// <summary>
        /// Works in two stages: while the canvas is not captured and the left button is pressed
        /// over the hovered speaker, the start point is saved and the canvas captures the mouse;
        /// once captured, each move converts the horizontal offset into a new delay.
        /// </summary>
        private void diagram_MouseMove(object sender, MouseEventArgs e)
        {
            Canvas diagram = sender as Canvas;
            System.Windows.Point mouse = e.GetPosition(diagram);
            // Positions at or beyond the canvas right edge are ignored.
            if (mouse.X >= diagram.Width)
                return;
            if (diagram.IsMouseCaptured == true)
            {

                if (e.LeftButton == MouseButtonState.Pressed)
                {
                    double dx = mouse.X - drag.X;
                    if (dx != 0d)
                    {
                        float newval;
                        // unit is the full track range in the channel's current delay unit; since
                        // UpdateDelayParameter passes ms / 1000 to the same call, 0.1 here is the
                        // 100 ms of fDelayMax.
                        float unit = DSP.Delay.DelayInUnit(0.1f, globaldevicedata.linearraydelay[drag.chan].unit, globaldevicedata.delaytemp);
                        // The offset is scaled so that crossing the whole track (canvas width
                        // minus image width) adds the full range. Example: width 500, image 100
                        // and a range of 100: dragging 40 px right from 20 gives 20 + 40 * 100 /
                        // 400 = 30, which is then clamped to 0..range.
                        newval = (float)(drag.value + dx * unit / ((double)diagram.Width - speaker[0].Source.Width));
                        if (newval > unit) newval = unit;
                        else if (newval < 0) newval = 0;
                        globaldevicedata.linearraydelay[drag.chan].delayvalue = newval;


                        // Each move writes the channel straight to the device, then refreshes the
                        // control, the speaker position and the Bodeplot from the stored value.
                        DeviceInterface.DeviceMessage(globaldevicedata.hdev,REQUESTTYPE.WRITE,DATATYPE.LINEARRAYDELAY,drag.chan,0,ref globaldevicedata.linearraydelay[drag.chan]);

                        delaycontrols[drag.chan].SetDelay(globaldevicedata.linearraydelay[drag.chan].delayvalue);
                        delaycontrols[drag.chan].SetBypass(globaldevicedata.linearraydelay[drag.chan].bypass);
                        UpdateSpeakerPosition(drag.chan);
                        bodeplot.CalculateFilter00(DATATYPE.LINEARRAYDELAY, drag.chan);

                    }

                }
            }
            else if (drag.chan > -1 && speaker[drag.chan].IsMouseDirectlyOver)
            {
                if (e.LeftButton == MouseButtonState.Pressed)
                {
                    diagram.Cursor = Cursors.Hand;
                    // The drag is relative, so the new delay is drag.value plus the offset from
                    // drag.X; both must be saved before capture.
                    drag.X = mouse.X;
                    drag.value = globaldevicedata.linearraydelay[drag.chan].delayvalue;
                    diagram.CaptureMouse();
                }
            }
        }


        /// <summary>
        /// Places speaker c so that its left edge is proportional to its delay in ms: with a 400 px
        /// track (canvas width minus image width), 25 ms puts it at 25 / 100 * 400 = 100 px.
        /// </summary>
        private void UpdateSpeakerPosition(int c)
        {
            if (globaldevicedata == null)
                return;
            float dt = DSP.Delay.DelayInMS(globaldevicedata.linearraydelay[c].delayvalue, globaldevicedata.linearraydelay[c].unit, globaldevicedata.delaytemp);
            double w = diagram.Width - speaker[0].Source.Width;
            Canvas.SetLeft(speaker[c], (dt / fDelayMax) * w);
        }

        /// <summary>
        /// Ends a drag: releases capture, restores the arrow cursor, removes the glow and the white
        /// label text, and snaps the speaker to the position of the stored delay.
        /// </summary>
        private void MouseButtonUp()
        {
            if (diagram.IsMouseCaptured == true)
            {
                diagram.ReleaseMouseCapture();
                diagram.Cursor = Cursors.Arrow;
                bool VistaOrLater = (Environment.OSVersion.Platform == PlatformID.Win32NT) && (Environment.OSVersion.Version.Major >= 6);
                if (VistaOrLater == true)
                    if (speaker[drag.chan].BitmapEffect != null)
                        speaker[drag.chan].BitmapEffect = null;
                    else RemoveEffect();
                delaycontrols[drag.chan].channellabel.Foreground = new SolidColorBrush(System.Windows.Media.Colors.White);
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
        /// Handles a parameter change raised by a DelayControl whose Tag holds its channel. The
        /// bypass image is reloaded only when bypass actually changes; the delay value and unit are
        /// always copied, written to the device and echoed back to the control.
        /// </summary>
        private void delay_Parameter(object sender, RoutedEventArgs e)
        {
            DelayParameterEventArgs pe = e as DelayParameterEventArgs;
            DelayControl con = sender as DelayControl;
            int chan = int.Parse(con.Tag.ToString());


            if (globaldevicedata.linearraydelay[chan].bypass != pe.delay.bypass)
            {
                globaldevicedata.linearraydelay[chan].bypass = pe.delay.bypass;
                string s;
                if (pe.delay.bypass == true)
                    s = bypassimageuri;
                else s = uri[chan];
                speaker[chan].Source = new BitmapImage(new Uri(s));
            }

            globaldevicedata.linearraydelay[chan].delayvalue = pe.delay.delayvalue;
            globaldevicedata.linearraydelay[chan].unit = pe.delay.unit;
               

            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.LINEARRAYDELAY, chan, 0, ref globaldevicedata.linearraydelay[chan]);

            delaycontrols[chan].SetDelay(globaldevicedata.linearraydelay[chan].delayvalue);
            delaycontrols[chan].SetBypass(globaldevicedata.linearraydelay[chan].bypass);

            UpdateSpeakerPosition(chan);
            bodeplot.CalculateFilter00(DATATYPE.LINEARRAYDELAY, chan);
        }




        /// <summary>
        /// Called periodically by the owner. It first reads the temperature: the current delaytemp
        /// is placed in the shared mr.lParam buffer, a FUNCTION request is sent, and on a return of
        /// 1 the value read back becomes delaytemp and the delays are redrawn. The rest runs only
        /// when lParam differs from the previous call, and reloads each channel's unit, delay,
        /// bypass and image from globaldevicedata.
        /// </summary>
        public Int32 OnTimer(Int32 wParam, Int32 lParam)
        {
        
            globaldevicedata.mr.request = REQUESTTYPE.READ;
            globaldevicedata.mr.type = MDATATYPE.TYPE_FLOAT;

            // DELAY TEMP READ
            globaldevicedata.mr.idc = globaldevicedata.delaytempID;
            // sl carries the temperature between its float field fval and its int field ival,
            // because Marshal writes and reads an Int32.
            SingleInt32Union sl = new SingleInt32Union();

            sl.fval = globaldevicedata.delaytemp;
            Marshal.WriteInt32(globaldevicedata.mr.lParam, sl.ival);

            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr) == 1)
            {
                sl.ival = Marshal.ReadInt32(globaldevicedata.mr.lParam);
                globaldevicedata.delaytemp = sl.fval;
                temp(sl.fval);
                SetAllDelays();
            }
            // Same fingerprint as last time, so only the temperature was refreshed.
            if (this.fingerprint == lParam)
            {
                return 0;
            }
            fingerprint = lParam;

            for (int i = 0; i < 1; i++)
            {
                delaycontrols[i].SetUnit(globaldevicedata.linearraydelay[i].unit);
                delaycontrols[i].SetDelay(globaldevicedata.linearraydelay[i].delayvalue);
                delaycontrols[i].SetBypass(globaldevicedata.linearraydelay[i].bypass);

                string s;
                if (globaldevicedata.linearraydelay[i].bypass == true)
                    s = bypassimageuri;
                else s = uri[i];
                speaker[i].Source = new BitmapImage(new Uri(s));

                UpdateSpeakerPosition(i);

                // Suppresses delayunit_SelectionChanged so that loading the stored unit does not
                // convert and rewrite the delays.
                enable_events = false;
                delayunit.SelectedIndex = (int)globaldevicedata.linearraydelay[i].unit;
                SetTempValue();
                SetAllDelays();
                enable_events = true;

            }
 
            return 0;

        }

        /// <summary>
        /// Shows delaytemp rounded to whole degrees; index 1 of tempunit means Fahrenheit, so 25 °C
        /// shows as "77 °F".
        /// </summary>
        private void SetTempValue()
        {
            if (tempunit.SelectedIndex == 0)
            {
                this.tempvalue.Text = (Math.Round(globaldevicedata.delaytemp)).ToString() + " °C";
            }
            else
            {
                this.tempvalue.Text = (Math.Round(globaldevicedata.delaytemp * 1.8+32)).ToString() + " °F";
            }


        }

        /// <summary>
        /// Sets delayunit to channel 0's unit and pushes every stored parameter to its
        /// DelayControl; when the index changes, this raises delayunit_SelectionChanged unless
        /// enable_events is false.
        /// </summary>
        private void SetAllDelays()
        {


            delayunit.SelectedIndex = (int)globaldevicedata.linearraydelay[0].unit;
            for (int i = 0; i < 1; i++)
            {
                delaycontrols[i].SetParameter(ref globaldevicedata.linearraydelay[i]);

            }
        }

        /// <summary>
        /// Switches every channel to the unit chosen in delayunit while keeping its time: the delay
        /// is turned into ms with its old unit and oldtemp, then back into the new unit with the
        /// current delaytemp.
        /// </summary>
        private void UpdateDelayParameter(float oldtemp)
        {

            DSP.DELAYUNIT unit = (DSP.DELAYUNIT)delayunit.SelectedIndex;
            for (int i = 0; i < 1; i++)
            {
                float ms = DSP.Delay.DelayInMS(globaldevicedata.linearraydelay[i].delayvalue, globaldevicedata.linearraydelay[i].unit, oldtemp);
                globaldevicedata.linearraydelay[i].unit = unit;
                globaldevicedata.linearraydelay[i].delayvalue = DSP.Delay.DelayInUnit(ms / 1000f, unit,
                    globaldevicedata.delaytemp);

            }
        }

        private void WriteAllDelays()
        {

            for (int i = 0; i < 1; i++)
            {
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.LINEARRAYDELAY, i, 0, ref globaldevicedata.linearraydelay[i]);
            }


        }

        /// <summary>
        /// Same exchange as the temperature read in OnTimer but with a WRITE request: delaytemp
        /// goes out through mr.lParam and, on a return of 1, the value in the buffer afterwards is
        /// taken as the new temperature.
        /// </summary>
        private void WriteDelayTemp()
        {
            globaldevicedata.mr.request = REQUESTTYPE.WRITE;
            globaldevicedata.mr.type = MDATATYPE.TYPE_FLOAT;

            globaldevicedata.mr.idc = globaldevicedata.delaytempID;
            SingleInt32Union sl = new SingleInt32Union();

            sl.fval = globaldevicedata.delaytemp;
            Marshal.WriteInt32(globaldevicedata.mr.lParam, sl.ival);

            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr) == 1)
            {
                sl.ival = Marshal.ReadInt32(globaldevicedata.mr.lParam);
                globaldevicedata.delaytemp = sl.fval;
                temp(sl.fval);
                SetAllDelays();
            }
        }

        /// <summary>
        /// Order matters: values are converted to the new unit first, then shown and written, and
        /// the X axis is switched to the same unit.
        /// </summary>
        private void delayunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)
            {
                UpdateDelayParameter(globaldevicedata.delaytemp);
                SetAllDelays();
                WriteAllDelays();

                this.XAxis.SetDelayUnit = (DSP.DELAYUNIT)delayunit.SelectedIndex;
            }

        }

        private void tempunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {


            if (enable_events)
                SetTempValue();


        }



        /// <summary>
        /// Keeps digits, '-', '.' and ',' (turned into '.'), skips spaces and stops at the first
        /// other character, so "21 °C" parses as 21. Parsing uses the invariant culture; an empty
        /// or malformed result returns false.
        /// </summary>
        private bool GetTempFromString(ref string s, out float fval)
        {
            fval = 0;
            string ts = "";
            char c;
            foreach (char ch in s)
            {
                c = ch;

                if ((c >= '0' && c <= '9') || c == '-' || c == '.' || c == ',')
                {
                    if (c == ',') ts = ts + '.';
                    else ts = ts + c;
                }
                else if (c == ' ') continue;
                else break;

            }

            return (float.TryParse(ts, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out fval));
        }

        /// <summary>
        /// Stores val as the current temperature and refreshes its text; it does not write to the
        /// device.
        /// </summary>
        private void temp(float val)
        {

            globaldevicedata.delaytemp = val;
            SetTempValue();
        }

        /// <summary>
        /// Lowers the shown value by one degree in the shown unit, converts Fahrenheit to Celsius,
        /// clamps to -20..60 °C and writes it. Example in °F: "77 °F" gives 76, then (76 - 32) *
        /// 0.5555556 ≈ 24.4 °C. Unparsable text is replaced by the current temperature.
        /// </summary>
        private void tempvalue_ValueDown(object sender, RoutedEventArgs e)
        {


            float val;
            string s = tempvalue.Text;
            if (GetTempFromString(ref s, out val))
            {

                val = val - 1;
                if (tempunit.SelectedIndex == 1)
                    val = (val - 32) * 0.5555556f;
                if (val < -20) val = -20;
                else if (val > 60) val = 60;

                temp(val);
                WriteDelayTemp();
            }
            else temp(globaldevicedata.delaytemp);


        }

        /// <summary>
        /// Same as tempvalue_ValueDown but one degree up.
        /// </summary>
        private void tempvalue_ValueUp(object sender, RoutedEventArgs e)
        {


            float val;
            string s = tempvalue.Text;
            if (GetTempFromString(ref s, out val))
            {

                val = val + 1;
                if (tempunit.SelectedIndex == 1)
                    val = (val - 32) * 0.5555556f;

                if (val < -20) val = -20;
                else if (val > 60) val = 60;

                temp(val);
                WriteDelayTemp();
            }
            else temp(globaldevicedata.delaytemp);


        }

        /// <summary>
        /// Takes the edited text as it is, with the same conversion, clamp and write as the step
        /// handlers.
        /// </summary>
        private void tempvalue_ValueChanged(object sender, RoutedEventArgs e)
        {

            float val;
            string s = tempvalue.Text;
            if (GetTempFromString(ref s, out val))
            {
                if (tempunit.SelectedIndex == 1)
                    val = (val - 32) * 0.5555556f;

                if (val < -20) val = -20;
                else if (val > 60) val = 60;

                temp(val);
                WriteDelayTemp();
            }
            else temp(globaldevicedata.delaytemp);

        }

        /// <summary>
        /// Discards the edit by showing the stored temperature again.
        /// </summary>
        private void tempvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {

            temp(globaldevicedata.delaytemp);

        }
    }
}
