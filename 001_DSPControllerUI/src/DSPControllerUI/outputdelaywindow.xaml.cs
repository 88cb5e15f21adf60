/*
 * Lets the user set one output channel's delay on a DSP device, either by dragging a speaker icon
 * along a canvas or through a DelayControl, and set the temperature that DSP.Delay uses when
 * converting between delay units. Delay edits update globaldevicedata, send the changed record to
 * the native library through fnPtrCommand, refresh the DelayControl, move the icon and ask
 * bodeplot to recompute. Hover handlers set drag.chan, MouseMove then starts mouse capture and
 * derives the new value from the pointer offset, and button release ends the drag. The
 * enable_events flag keeps programmatic combo box changes from running their handlers.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Input;
using System.Windows.Media.Effects;
using System.Runtime.InteropServices;
using System.Globalization;
using QuasaRel;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for outputdelaywindow.xaml
    /// </summary>
    public partial class OutputDelayWindow : UserControl
    {
        /// <summary>
        /// Imports
        /// </summary>
        [DllImport("RCM28DSPUI", EntryPoint = "fnPtrCommand")]
        extern static int fnPtrCommand(long h, CMD cmd, int c, int idx, ref DSP.MDELAY ptr);

        /// <summary>
        /// Sends a single float; used only for CMD.DELAYTEMP, where WriteDelayTemp treats a return
        /// of 1 as success.
        /// </summary>
        [DllImport("RCM28DSPUI", EntryPoint = "fnFloatCommand")]
        extern static int fnFloatCommand(long h, CMD cmd, int c, int idx, float val);

        /// <summary>
        /// Full-scale delay in ms that UpdateSpeakerPosition maps onto the canvas width.
        /// </summary>
        private float fDelayMax=1000.0f;	// Max delay time in ms.
        /// <summary>
        /// Shared device state holding the handle, the per-channel delay records and the delay
        /// temperature in Celsius; most handlers use it without a null check, so it must be
        /// assigned before the control is shown or edited.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Now the local data
        /// </summary>
        private RCM28DSPUINET.DragOperation drag = new RCM28DSPUINET.DragOperation();
        /// <summary>
        /// These arrays are indexed by the channel number read from each element's Tag; only
        /// channel 0 exists, so every loop stops at 1.
        /// </summary>
        private Image[] speaker = new Image[1];
        private DelayControl[] delaycontrols = new DelayControl[1];
        /// <summary>
        /// Normal icon per channel; bypassimageuri replaces it while that channel is bypassed.
        /// </summary>
        private string[] uri = new string[1];
        private string bypassimageuri = string.Format("pack://application:,,,/DSPControllerUI;component/images/speakergray.png");
       
        private int fingerprint;
      
        /// <summary>
        /// Selected temperature unit index (0 Celsius, 1 Fahrenheit), kept so SetDelayOptions can
        /// restore the combo box.
        /// </summary>
        private int tu;
 
        public Bodeplot bodeplot;
        /// <summary>
        /// False while SetDelayOptions sets the combo boxes, so their SelectionChanged handlers
        /// neither convert nor send anything.
        /// </summary>
        private bool enable_events;

        public OutputDelayWindow()
        {
            InitializeComponent();
            // With chan at -1, MouseMove cannot start a drag until the pointer enters an icon.
            drag.tag = -1;
            drag.chan = -1;
            delaycontrols[0] = delay1;
            speaker[0] = SpeakerGreen;
            uri[0] = string.Format("pack://application:,,,/DSPControllerUI;component/images/speakergreen.png");
            for (int c = 0; c < 1; c++)
            {
                // A failed image load leaves the icon's existing source in place instead of
                // failing construction.
                try
                {
                    speaker[c].Source = new System.Windows.Media.Imaging.BitmapImage(new Uri(uri[c]));
                }
                catch (SystemException) { }

            }
        }
#region events
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            delaycontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle");
            SetDelayOptions();
        }

        public void SetDelayOptions()
        {
            // Selecting indexes here raises SelectionChanged; the flag makes those handlers return
            // without action.
            enable_events = false;
            tempunit.SelectedIndex = tu;
            // Falls back to index 0 when no device data has been assigned yet.
            delayunit.SelectedIndex = (globaldevicedata == null) ? 0 : (int)globaldevicedata.outputdelay[0].unit;
            enable_events = true;
        }
        private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
        {
        }
        private void diagram_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Refreshes the temperature text each time the diagram becomes visible, as the value
            // may have changed while it was hidden.
            if ((bool)e.NewValue)
            {
                SetTempValue(globaldevicedata.delaytemp);
            }
        }

        /// <summary>
        /// Adds a white glow to the icon of drag.chan, so drag.chan must already be a valid
        /// channel.
        /// </summary>
        private void AddEffect()
        {
            DropShadowEffect e = new DropShadowEffect();
            e.Color = Colors.White;
            e.ShadowDepth = 0;
            e.BlurRadius = 6;
            speaker[drag.chan].Effect = e;
        }
        private void RemoveEffect()
        {
            speaker[drag.chan].Effect = null;
        }
        private void diagram_IsMouseDirectlyOverChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            Image s = sender as Image;
            // The Tag holds the channel index, which also selects the DelayControl and the hover
            // colour.
            int tag = Int32.Parse(s.Tag.ToString());
            // The glow effect is applied only on Windows NT with a major version of 6 or later.
            bool isVista = ((Environment.OSVersion.Platform == PlatformID.Win32NT) &&
            (Environment.OSVersion.Version.Major >= 6));

            if ((bool)e.NewValue)
            {
                Color c;
                switch (tag)
                {
                    case 0: c = Color.FromRgb(0x03, 0xfe, 0x03); break;
                    case 1: c = Color.FromRgb(0xfe, 0xfe, 0x03); break;
                    case 2: c = Color.FromRgb(0xfe, 0x03, 0x03); break;
                    case 3: c = Color.FromRgb(0x03, 0x03, 0xfe); break;
                    case 4: c = Color.FromRgb(0x03, 0xfe, 0xfe); break;
                    case 5: c = Color.FromRgb(0xfe, 0x03, 0xfe); break;
                    default: c = Color.FromRgb(0xff, 0xff, 0xff); break;
                }
                SolidColorBrush b = new SolidColorBrush(c);
                delaycontrols[tag].channellabel.Foreground = new SolidColorBrush(Colors.Black);
                speaker[tag].Cursor = System.Windows.Input.Cursors.Hand;
                // Marks this channel as the one a left-button press in MouseMove will start
                // dragging.
                drag.chan = tag;
                if (isVista)
                {
                    AddEffect();
                }
            }
            else
            {
                // During a drag the diagram holds capture, so leaving the icon must not clear
                // drag.chan or the highlight; MouseButtonUp tidies up instead.
                if (!diagram.IsMouseCaptured)
                {
                    delaycontrols[tag].channellabel.Foreground = new SolidColorBrush(Colors.White);
                    if (isVista)
                    {
                        // Clears the glow through Effect unless a BitmapEffect is set, in which
                        // case that is cleared instead.
                        if (speaker[drag.chan].BitmapEffect == null) // XP?
                        {
                            RemoveEffect();
                        }
                        else
                        {
                            speaker[drag.chan].BitmapEffect = null;
                        }
                    }                   
                    drag.chan = -1;
                }
            }
        }

        private void diagram_MouseMove(object sender, MouseEventArgs e)
        {
            Canvas dragarea = sender as Canvas;
            System.Windows.Point p = e.GetPosition(dragarea);
            // Positions at or beyond the canvas width are ignored.
            if (p.X >= diagram.Width)
            {
                return;
            }
            if (diagram.IsMouseCaptured)
            {
                if (e.LeftButton == MouseButtonState.Pressed)
                {
                    // The offset is taken from the drag start rather than the last event, so the
                    // result is start value plus total offset and rounding does not build up
                    // across moves.
                    double change = p.X - drag.X;
                    if (change != 0.0)
                    {
                        // delayUnit is DelayInUnit of 1.0, the value UpdateDelayValues treats as
                        // seconds, so dragging across the free width w - m adds one second in the
                        // channel's unit; e.g. w 400, icon 40, a 36-pixel move adds a tenth of
                        // delayUnit, and the result is clamped to 0..delayUnit.
                        float delayUnit = DSP.Delay.DelayInUnit(1.0f, globaldevicedata.outputdelay[drag.chan].unit, globaldevicedata.delaytemp);
                        double w = diagram.Width;
                        double m = speaker[0].Source.Width;
                        float ad = (float)(drag.value + change * delayUnit / (w - m));
                        if (ad < 0.0f)
                        {
                            ad = 0;
                        }
                        else if (ad > delayUnit)
                        {
                            ad = delayUnit;
                        }
                        // The value is stored, sent to the device, then the control is refreshed
                        // from the stored record before the icon moves and the Bode plot is
                        // recomputed.
                        globaldevicedata.outputdelay[drag.chan].delayvalue = ad;
                        fnPtrCommand(globaldevicedata.hdev, CMD.OUTPUTDELAY, drag.chan, 0, ref globaldevicedata.outputdelay[drag.chan]);
                        delaycontrols[drag.chan].SetDelay(globaldevicedata.outputdelay[drag.chan].delayvalue);
                        delaycontrols[drag.chan].SetBypass(globaldevicedata.outputdelay[drag.chan].bypass);
                        UpdateSpeakerPosition(drag.chan);
                        bodeplot.CalculateFilter00(DATATYPE.OUTPUTDELAY,drag.chan);
                    }
                }
            }
            else
            {
                // drag.chan is set while the pointer is over a speaker icon, so a press starts a
                // drag only for the speaker under the pointer.
                if (drag.chan > -1)
                {
                    if (e.LeftButton == MouseButtonState.Pressed)
                    {
                        diagram.Cursor = System.Windows.Input.Cursors.Hand;
                        // Records the start point that later moves measure from.
                        drag.X = p.X;
                        drag.value = globaldevicedata.outputdelay[drag.chan].delayvalue;
                        // Capture keeps moves outside the icon reaching the canvas and stops the
                        // icon's leave handler from clearing drag.chan mid-drag.
                        diagram.CaptureMouse();
                    }
                }
            }
        }
        /// <summary>
        /// Places the icon in proportion to the delay in ms against fDelayMax; e.g. 500 ms with a
        /// free width of 360 puts its left edge at 180.
        /// </summary>
        private void UpdateSpeakerPosition(int c)
        {
            if(globaldevicedata==null)
            {
                return;
            }
            float fd = DSP.Delay.DelayInMS(globaldevicedata.outputdelay[c].delayvalue, globaldevicedata.outputdelay[c].unit, globaldevicedata.delaytemp);
            double wd = (diagram.Width - speaker[0].Source.Width);
            Canvas.SetLeft(speaker[c], ((fd / fDelayMax) * wd));
        }

        /// <summary>
        /// Ends a drag: releases capture, removes the glow and highlight and snaps the icon to the
        /// stored delay.
        /// </summary>
        private void MouseButtonUp()
        {
            if (diagram.IsMouseCaptured)
            {
                diagram.ReleaseMouseCapture();
                diagram.Cursor = System.Windows.Input.Cursors.Arrow;
                bool isVista = ((Environment.OSVersion.Platform == PlatformID.Win32NT) &&
                (Environment.OSVersion.Version.Major >= 6));
                if (isVista)
                {
                    if (speaker[drag.chan].BitmapEffect == null) // XP?
                    {
                        RemoveEffect();
                    }
                    else
                    {
                        speaker[drag.chan].BitmapEffect = null;
                    }
                }
                delaycontrols[drag.chan].channellabel.Foreground = new SolidColorBrush(Colors.White);
                speaker[drag.chan].Cursor = System.Windows.Input.Cursors.Hand;
                UpdateSpeakerPosition(drag.chan);
                // drag.chan stays set while the pointer is still over the icon, so a new press can
                // drag again without leaving and re-entering it.
                if (!speaker[drag.chan].IsMouseDirectlyOver)
                {
                    drag.chan = -1;
                }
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
        /// Handles a DelayControl edit; the event's delay record replaces the stored one whole and
        /// is sent to the device.
        /// </summary>
        private void delay_Parameter(object sender, RoutedEventArgs e)
        {
            DelayParameterEventArgs dpea = e as DelayParameterEventArgs;
            DelayControl delayc = sender as DelayControl;
            int c = Int32.Parse(delayc.Tag.ToString());
            // The icon image is reloaded only when the bypass state flips, showing the grey icon
            // while bypassed.
            if (globaldevicedata.outputdelay[c].bypass != dpea.delay.bypass)
            {
                string uristring;
                if (dpea.delay.bypass)
                {
                    uristring = bypassimageuri;
                }
                else
                {
                    uristring = uri[c];
                }
                speaker[c].Source = new System.Windows.Media.Imaging.BitmapImage(new Uri(uristring));
            }
            globaldevicedata.outputdelay[c] = dpea.delay;
            fnPtrCommand(globaldevicedata.hdev, CMD.OUTPUTDELAY, c, 0, ref globaldevicedata.outputdelay[c]);
            // The control is refreshed from the record as stored after the send.
            delaycontrols[c].SetDelay(globaldevicedata.outputdelay[c].delayvalue);
            delaycontrols[c].SetBypass(globaldevicedata.outputdelay[c].bypass);
            UpdateSpeakerPosition(c);
            bodeplot.CalculateFilter00(DATATYPE.OUTPUTDELAY,c);
        }
        /// <summary>
        /// Stores the temperature in Celsius and shows it in the selected unit rounded to whole
        /// degrees; e.g. 20 is shown as 68 °F.
        /// </summary>
        public void SetTempValue(float f)
        {
            globaldevicedata.delaytemp = f;
            if (tempunit.SelectedIndex==0)
            {
                tempvalue.Text = (Math.Round(globaldevicedata.delaytemp,0)).ToString() + " " + '\u00B0' + "C";
            }
            else
            {
                tempvalue.Text = (Math.Round((globaldevicedata.delaytemp * 1.8) + 32.0,0)).ToString() + " " + '\u00B0' + 'F';
            }
        }

        /// <summary>
        /// Pushes the stored record of channel c into its control and updates the icon image and
        /// position to match.
        /// </summary>
        public void SetDelay(int c)
        {
            delaycontrols[c].SetParameter(ref globaldevicedata.outputdelay[c]);
            string uristring;
            if (globaldevicedata.outputdelay[c].bypass)
            {
                uristring = bypassimageuri;
            }
            else
            {
                uristring = uri[c];
            }
            speaker[c].Source = new System.Windows.Media.Imaging.BitmapImage(new Uri(uristring));
            UpdateSpeakerPosition(c);
        }
        /// <summary>
        /// Sets the unit combo box from channel 0 and reloads each control from globaldevicedata.
        /// </summary>
        private void SetAllDelayControls()
        {
            delayunit.SelectedIndex = (int)globaldevicedata.outputdelay[0].unit;
            for (int c = 0; c < 1; c++)
            {
                delaycontrols[c].SetParameter(ref globaldevicedata.outputdelay[c]);
            }
        }
        /// <summary>
        /// Re-expresses each delay in the newly selected unit, converting the old value to ms with
        /// oldtemp and back with the current temperature.
        /// </summary>
        private void UpdateDelayValues(float oldtemp)
        {
            DSP.DELAYUNIT newunit = (DSP.DELAYUNIT)delayunit.SelectedIndex ;
            for (int c = 0; c < 1; c++)
            {

                // The ms value must be read before the unit field is overwritten, or it would be
                // converted with the new unit.
                float ms = DSP.Delay.DelayInMS(globaldevicedata.outputdelay[c].delayvalue, globaldevicedata.outputdelay[c].unit, oldtemp);
                globaldevicedata.outputdelay[c].unit = newunit;
                globaldevicedata.outputdelay[c].delayvalue = DSP.Delay.DelayInUnit(ms / 1000.0f, newunit, globaldevicedata.delaytemp);
            }
        }

        private void WriteAllDelays()
        {
            for (int c = 0; c < 1; c++)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.OUTPUTDELAY, c, 0, ref globaldevicedata.outputdelay[c]);
            }
        }

        private void WriteDelayTemp()
        {
            // Display and controls are refreshed only when the device returns 1; the stored
            // temperature has already been changed by the caller either way.
            if (fnFloatCommand(globaldevicedata.hdev, CMD.DELAYTEMP, 0, 0, globaldevicedata.delaytemp) == 1)
            {
                SetTempValue(globaldevicedata.delaytemp);
                SetAllDelayControls();
            }
        }

        /// <summary>
        /// Order matters: values are converted while the old unit is still stored, then the
        /// controls are refreshed, the records sent and the plot axis switched.
        /// </summary>
        private void delayunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)
            {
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

                // Remembers the unit so SetDelayOptions can restore it.
                tu = tempunit.SelectedIndex;

                SetTempValue(globaldevicedata.delaytemp);
            }
        }

        /// <summary>
        /// Keeps digits, dots, commas and minus signs up to the first other non-space character,
        /// turning commas into dots; e.g. "21,5 °C" becomes "21.5". Returns false when the result
        /// does not parse.
        /// </summary>
        private bool GetTempFromString(ref string s,out float fval)
        {
            fval = 0.0f;
            string cs = "";
            foreach (char c in s)
            {
                if (((c >= '0') && (c <= '9')) || (c == '.' || c == ',' || c=='-'))
                {
                    if (c == ',')
                    {
                        cs += '.';
                    }
                    else
                    {
                        cs += c;
                    }
                }
                else if (c != ' ')
                    break;

            }
            if (Single.TryParse(cs, NumberStyles.Float, CultureInfo.InvariantCulture, out fval))
                return true;
            else
                return false;
        }

        private void tempvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            float fval;
            string cs = tempvalue.Text;
            if (GetTempFromString(ref cs, out fval))
            {
                // The step is one degree in the displayed unit, taken before any conversion; e.g.
                // "68 °F" becomes 67 °F, stored as about 19.4 °C.
                fval--;
                if (tempunit.SelectedIndex == 1) // convert from F to C
                {
                    fval = (fval - 32.0f) * (5.0f / 9.0f);
                }
                // Conversion happens first, so the -20 to 60 limits are always in Celsius.
                if (fval < -20.0f)
                {
                    fval = -20.0f;
                }
                else if (fval > 60.0f)
                {
                    fval = 60.0f;
                }
                float oldtemp = globaldevicedata.delaytemp;
                SetTempValue(fval);
                WriteDelayTemp();

            }
            else
            {
                // Unparsable text is replaced with the stored temperature.
                SetTempValue(globaldevicedata.delaytemp);
            }
        }

        private void tempvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            float fval;
            string cs = tempvalue.Text;
            if (GetTempFromString(ref cs, out fval))
            {
                // Same flow as ValueDown but one degree higher.
                fval++;
                if (tempunit.SelectedIndex == 1) // convert from F to C
                {
                    fval = (fval - 32.0f) * (5.0f / 9.0f);
                }
                if (fval < -20.0f)
                {
                    fval = -20.0f;
                }
                else if (fval > 60.0f)
                {
                    fval = 60.0f;
                }
                float oldtemp = globaldevicedata.delaytemp;
                SetTempValue(fval);
                WriteDelayTemp();

            }
            else
            {
                SetTempValue(globaldevicedata.delaytemp);
            }
        }

        private void tempvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            float fval;
            string cs = tempvalue.Text;
            // Applies the typed value with no step, converting and clamping as in ValueUp.
            if (GetTempFromString(ref cs, out fval))
            {
                if (tempunit.SelectedIndex == 1) // convert from F to C
                {
                    fval = (fval - 32.0f) * (5.0f / 9.0f);
                }
                if (fval < -20.0f)
                {
                    fval = -20.0f;
                }
                else if (fval > 60.0f)
                {
                    fval = 60.0f;
                }
                float oldtemp = globaldevicedata.delaytemp;
                SetTempValue(fval);
                WriteDelayTemp();

            }
            else
            {
                SetTempValue(globaldevicedata.delaytemp);
            }
        }

        /// <summary>
        /// Cancelling discards the edit by redisplaying the stored temperature.
        /// </summary>
        private void tempvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            SetTempValue(globaldevicedata.delaytemp);
        }


 #endregion
    }
 }
