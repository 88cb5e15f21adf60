/*
 * Implements a one-channel line-array delay panel. It shows the delay as a speaker image that the
 * user drags along a canvas, next to a numeric delay control, a delay-unit selector and a
 * speaker-temperature field. Every edit goes the same way: the value is written into the shared
 * DEVICE record, sent to the native DSP library through fnPtrCommand or fnFloatCommand, echoed
 * back into the controls, and then the speaker position and the Bode plot are refreshed.
 * globaldevicedata and bodeplot must be assigned before the control becomes visible or receives
 * input, because the handlers use them without null checks.
 */
namespace DSPControllerUI {
    
    
    public partial class LineArrayDelayWindow : System.Windows.Controls.UserControl {
        
        /// <summary>
        /// Shared device state: the per-channel delay records, the native handle hdev, and
        /// delaytemp, which is always held in degrees Celsius whatever unit is displayed.
        /// </summary>
        public DEVICE globaldevicedata;
        private int fingerprint;
        /// <summary>
        /// Selected temperature-unit index, where 0 is °C and 1 is °F. SetDelayOptions restores it
        /// into the combo box.
        /// </summary>
        private int tu;
        public Bodeplot bodeplot;
        /// <summary>
        /// While false, the combo-box SelectionChanged handlers do nothing, so setting
        /// SelectedIndex from code does not rewrite device values.
        /// </summary>
        private bool enable_events;
        
        [System.Runtime.InteropServices.DllImport("RCM28DSPUI", EntryPoint = "fnPtrCommand")]
        private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref DSP.MDELAY ptr);
        
        [System.Runtime.InteropServices.DllImport("RCM28DSPUI", EntryPoint = "fnFloatCommand")]
        private static extern int fnFloatCommand(long h, CMD cmd, int c, int idx, float val);
        
        /// <summary>
        /// Delay in milliseconds that places the speaker at the far right of the canvas. It matches
        /// the 0.1 s drag limit used in diagram_MouseMove.
        /// </summary>
        private float fDelayMax = 100f;
        /// <summary>
        /// Drag state: chan is the hovered or dragged channel, or -1 when there is none; X and
        /// value are the pointer position and delay captured when the drag starts.
        /// </summary>
        private RCM28DSPUINET.DragOperation drag = new RCM28DSPUINET.DragOperation();
        private System.Windows.Controls.Image[] speaker = new System.Windows.Controls.Image[1];
        private DelayControl[] delaycontrols = new DelayControl[1];
        private string[] uri = new string[1];
        private string bypassimageuri = "pack://application:,,,/DSPControllerUI;component/images/speakergray.png";
        
        public LineArrayDelayWindow() {
            InitializeComponent();
            // Starting at -1 means no channel is armed, so a press on the canvas does not start a
            // drag until the pointer has entered a speaker.
            drag.tag = -1;
            drag.chan = -1;
            delaycontrols[0] = delay1;
            speaker[0] = SpeakerGreen;
            uri[0] = "pack://application:,,,/DSPControllerUI;component/images/speakergreen.png";
            for (int channel = 0; channel < 1; channel++) {
                // A failed image load is swallowed, which leaves the speaker without a picture but
                // keeps the control usable.
                try {
                    speaker[channel].Source = new System.Windows.Media.Imaging.BitmapImage(new System.Uri(uri[channel]));
                } catch (System.SystemException) {
                }
            }
        }
        
        private void UserControl_Loaded(object sender, System.Windows.RoutedEventArgs e) {
            delaycontrols[0].channellabel.Style = (System.Windows.Style)this.FindResource("GreenLabelStyle");
            SetDelayOptions();
        }
        
        public void SetDelayOptions() {
            // Suppresses the two SelectionChanged handlers so that restoring the combo boxes only
            // updates the UI.
            enable_events = false;
            tempunit.SelectedIndex = tu;
            delayunit.SelectedIndex = (globaldevicedata == null) ? 0 : (int)globaldevicedata.linearraydelay[0].unit;
            enable_events = true;
        }
        
        private void diagram_SizeChanged(object sender, System.Windows.SizeChangedEventArgs e) {
        }
        
        private void diagram_IsVisibleChanged(object sender, System.Windows.DependencyPropertyChangedEventArgs e) {
            // Refreshes the temperature text whenever the panel is shown, since delaytemp may have
            // been changed elsewhere while it was hidden.
            if ((bool)e.NewValue) {
                SetTempValue(globaldevicedata.delaytemp);
            }
        }
        
        private void AddEffect() {
            System.Windows.Media.Effects.DropShadowEffect effect = new System.Windows.Media.Effects.DropShadowEffect();
            effect.Color = System.Windows.Media.Colors.White;
            effect.ShadowDepth = 0d;
            effect.BlurRadius = 6d;
            // drag.chan must already point at a valid channel; the hover handler sets it just
            // before calling this.
            speaker[drag.chan].Effect = effect;
        }
        
        private void RemoveEffect() {
            speaker[drag.chan].Effect = null;
        }
        
        private void diagram_IsMouseDirectlyOverChanged(object sender, System.Windows.DependencyPropertyChangedEventArgs e) {
            System.Windows.Controls.Image image = sender as System.Windows.Controls.Image;
            int channel = int.Parse(image.Tag.ToString());
            // The glow effect is only applied on Windows NT version 6 or later.
            bool vistaOrLater = System.Environment.OSVersion.Platform == System.PlatformID.Win32NT && System.Environment.OSVersion.Version.Major >= 6;
            // On hover, the label is highlighted in the channel colour (0 green, 1 yellow, others
            // white) and the channel is armed as drag.chan. On leave, the state is cleared only if
            // no drag holds the mouse capture, so a drag survives the pointer slipping off the
            // image.
            if ((bool)e.NewValue) {
                System.Windows.Media.Color color;
                switch (channel) {
                case 0:
                    color = System.Windows.Media.Color.FromRgb(3, 254, 3);
                    break;
                case 1:
                    color = System.Windows.Media.Color.FromRgb(254, 254, 3);
                    break;
                default:
                    color = System.Windows.Media.Color.FromRgb(255, 255, 255);
                    break;
                }
                System.Windows.Media.SolidColorBrush brush = new System.Windows.Media.SolidColorBrush(color);
                delaycontrols[channel].channellabel.Foreground = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Black);
                speaker[channel].Cursor = System.Windows.Input.Cursors.Hand;
                delaycontrols[channel].channellabel.Background = brush;
                drag.chan = channel;
                if (vistaOrLater) {
                    AddEffect();
                }
            } else if (!diagram.IsMouseCaptured) {
                delaycontrols[channel].channellabel.Foreground = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White);
                if (vistaOrLater) {
                    // Clears whichever effect is present, either the legacy BitmapEffect or the
                    // Effect set by AddEffect.
                    if (speaker[drag.chan].BitmapEffect == null) {
                        RemoveEffect();
                    } else {
                        speaker[drag.chan].BitmapEffect = null;
                    }
                }
                drag.chan = -1;
            }
        }
        
        private void diagram_MouseMove(object sender, System.Windows.Input.MouseEventArgs e) {
            System.Windows.Controls.Canvas canvas = sender as System.Windows.Controls.Canvas;
            System.Windows.Point position = e.GetPosition(canvas);
            // Pointer positions at or beyond the canvas width are ignored.
            if (position.X >= diagram.Width) {
                return;
            }
            if (diagram.IsMouseCaptured) {
                if (e.LeftButton == System.Windows.Input.MouseButtonState.Pressed) {
                    // The delay follows the pointer offset from where the drag started, not from
                    // the previous move, so rounding does not build up over a long drag.
                    double dx = position.X - drag.X;
                    if (dx != 0d) {
                        // The upper limit is 0.1 s expressed in the channel's current unit.
                        // Example: with a canvas 400 wide and an image 40 wide the track is 360,
                        // so moving 36 px to the right adds one tenth of that limit to the
                        // starting delay.
                        float maxdelay = DSP.Delay.DelayInUnit(0.1f, globaldevicedata.linearraydelay[drag.chan].unit, globaldevicedata.delaytemp);
                        float value = (float)(drag.value + dx * maxdelay / (diagram.Width - speaker[0].Source.Width));
                        if (value > maxdelay) {
                            value = maxdelay;
                        } else if (value < 0f) {
                            value = 0f;
                        }
                        globaldevicedata.linearraydelay[drag.chan].delayvalue = value;
                        // The new value is pushed to the device on every move. The control,
                        // position and plot are then refreshed from the stored record rather than
                        // from the local value.
                        fnPtrCommand(globaldevicedata.hdev, CMD.LINEARRAYDELAY, drag.chan, 0, ref globaldevicedata.linearraydelay[drag.chan]);
                        delaycontrols[drag.chan].SetDelay(globaldevicedata.linearraydelay[drag.chan].delayvalue);
                        delaycontrols[drag.chan].SetBypass(globaldevicedata.linearraydelay[drag.chan].bypass);
                        UpdateSpeakerPosition(drag.chan);
                        bodeplot.CalculateFilter00(DATATYPE.LINEARRAYDELAY, drag.chan);
                    }
                }
            } else if (drag.chan > -1 && e.LeftButton == System.Windows.Input.MouseButtonState.Pressed) {
                diagram.Cursor = System.Windows.Input.Cursors.Hand;
                drag.X = position.X;
                drag.value = globaldevicedata.linearraydelay[drag.chan].delayvalue;
                diagram.CaptureMouse();
            }
        }
        
        private void UpdateSpeakerPosition(int c) {
            if (globaldevicedata == null) {
                return;
            }
            // Position is computed in milliseconds so it does not depend on the display unit.
            // Example: 25 ms on a 360 px track gives a left offset of 25 / 100 × 360 = 90.
            float delayms = DSP.Delay.DelayInMS(globaldevicedata.linearraydelay[c].delayvalue, globaldevicedata.linearraydelay[c].unit, globaldevicedata.delaytemp);
            double range = diagram.Width - speaker[0].Source.Width;
            System.Windows.Controls.Canvas.SetLeft(speaker[c], delayms / fDelayMax * range);
        }
        
        private void MouseButtonUp() {
            if (diagram.IsMouseCaptured) {
                diagram.ReleaseMouseCapture();
                diagram.Cursor = System.Windows.Input.Cursors.Arrow;
                bool vistaOrLater = System.Environment.OSVersion.Platform == System.PlatformID.Win32NT && System.Environment.OSVersion.Version.Major >= 6;
                if (vistaOrLater) {
                    if (speaker[drag.chan].BitmapEffect == null) {
                        RemoveEffect();
                    } else {
                        speaker[drag.chan].BitmapEffect = null;
                    }
                }
                delaycontrols[drag.chan].channellabel.Foreground = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White);
                speaker[drag.chan].Cursor = System.Windows.Input.Cursors.Hand;
                UpdateSpeakerPosition(drag.chan);
                // If the pointer is still over the speaker, the channel stays armed so that a new
                // drag can start without a fresh hover event.
                if (!speaker[drag.chan].IsMouseDirectlyOver) {
                    drag.chan = -1;
                }
            }
        }
        
        private void diagram_IsMouseCapturedChanged(object sender, System.Windows.DependencyPropertyChangedEventArgs e) {
        }
        
        private void diagram_MouseLeftButtonUp(object sender, System.Windows.Input.MouseButtonEventArgs e) {
            MouseButtonUp();
        }
        
        /// <summary>
        /// Handles edits made in a DelayControl; the channel index comes from that control's Tag.
        /// </summary>
        private void delay_Parameter(object sender, System.Windows.RoutedEventArgs e) {
            DelayParameterEventArgs args = e as DelayParameterEventArgs;
            DelayControl control = sender as DelayControl;
            int channel = int.Parse(control.Tag.ToString());
            // The speaker image is only rebuilt when bypass actually changes. Bypass shows the
            // gray image; otherwise the channel's own image is used.
            if (globaldevicedata.linearraydelay[channel].bypass != args.delay.bypass) {
                globaldevicedata.linearraydelay[channel].bypass = args.delay.bypass;
                string imageuri;
                if (args.delay.bypass) {
                    imageuri = bypassimageuri;
                } else {
                    imageuri = uri[channel];
                }
                speaker[channel].Source = new System.Windows.Media.Imaging.BitmapImage(new System.Uri(imageuri));
            }
            globaldevicedata.linearraydelay[channel].delayvalue = args.delay.delayvalue;
            globaldevicedata.linearraydelay[channel].unit = args.delay.unit;
            fnPtrCommand(globaldevicedata.hdev, CMD.LINEARRAYDELAY, channel, 0, ref globaldevicedata.linearraydelay[channel]);
            // Writes the stored values back into the control after the device call, so the control
            // shows what the record now holds.
            delaycontrols[channel].SetDelay(globaldevicedata.linearraydelay[channel].delayvalue);
            delaycontrols[channel].SetBypass(globaldevicedata.linearraydelay[channel].bypass);
            UpdateSpeakerPosition(channel);
            bodeplot.CalculateFilter00(DATATYPE.LINEARRAYDELAY, channel);
        }
        
        /// <summary>
        /// Stores the value as Celsius and rounds it to whole degrees for display. Example: 20
        /// gives "20 °C", or 20 × 1.8 + 32 = "68 °F" when index 1 is selected.
        /// </summary>
        public void SetTempValue(float f) {
            globaldevicedata.delaytemp = f;
            if (tempunit.SelectedIndex == 0) {
                tempvalue.Text = System.Math.Round((double)globaldevicedata.delaytemp, 0) + " °C";
                return;
            }
            tempvalue.Text = System.Math.Round(globaldevicedata.delaytemp * 1.8 + 32d, 0) + " °F";
        }
        
        /// <summary>
        /// Refreshes the control, the speaker image and the position for channel c from the stored
        /// record.
        /// </summary>
        public void SetDelay(int c) {
            delaycontrols[c].SetParameter(ref globaldevicedata.linearraydelay[c]);
            string imageuri;
            if (globaldevicedata.linearraydelay[c].bypass) {
                imageuri = bypassimageuri;
            } else {
                imageuri = uri[c];
            }
            speaker[c].Source = new System.Windows.Media.Imaging.BitmapImage(new System.Uri(imageuri));
            UpdateSpeakerPosition(c);
        }
        
        /// <summary>
        /// The unit combo box takes the unit of channel 0.
        /// </summary>
        private void SetAllDelayControls() {
            delayunit.SelectedIndex = (int)globaldevicedata.linearraydelay[0].unit;
            for (int channel = 0; channel < 1; channel++) {
                delaycontrols[channel].SetParameter(ref globaldevicedata.linearraydelay[channel]);
            }
        }
        
        /// <summary>
        /// Each delay is converted to milliseconds at oldtemp, then back into the newly selected
        /// unit at the current temperature. This keeps the physical delay the same when the unit
        /// changes. The division by 1000 shows that DelayInUnit takes seconds.
        /// </summary>
        private void UpdateDelayValues(float oldtemp) {
            DSP.DELAYUNIT unit = (DSP.DELAYUNIT)delayunit.SelectedIndex;
            for (int channel = 0; channel < 1; channel++) {
                float delayms = DSP.Delay.DelayInMS(globaldevicedata.linearraydelay[channel].delayvalue, globaldevicedata.linearraydelay[channel].unit, oldtemp);
                globaldevicedata.linearraydelay[channel].unit = unit;
                globaldevicedata.linearraydelay[channel].delayvalue = DSP.Delay.DelayInUnit(delayms / 1000f, unit, globaldevicedata.delaytemp);
            }
        }
        
        private void WriteAllDelays() {
            for (int channel = 0; channel < 1; channel++) {
                fnPtrCommand(globaldevicedata.hdev, CMD.LINEARRAYDELAY, channel, 0, ref globaldevicedata.linearraydelay[channel]);
            }
        }
        
        private void WriteDelayTemp() {
            // The display and the delay controls are refreshed only when the native call returns
            // 1.
            if (fnFloatCommand(globaldevicedata.hdev, CMD.DELAYTEMP, 0, 0, globaldevicedata.delaytemp) == 1) {
                SetTempValue(globaldevicedata.delaytemp);
                SetAllDelayControls();
            }
        }
        
        /// <summary>
        /// Order matters here: values are converted first, then the controls are refreshed, then
        /// all delays are written to the device, and finally the plot axis unit is switched.
        /// </summary>
        private void delayunit_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e) {
            if (enable_events) {
                UpdateDelayValues(globaldevicedata.delaytemp);
                SetAllDelayControls();
                WriteAllDelays();
                XAxis.SetDelayUnit = (DSP.DELAYUNIT)delayunit.SelectedIndex;
            }
        }
        
        /// <summary>
        /// Only the display changes; delaytemp stays in Celsius.
        /// </summary>
        private void tempunit_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e) {
            if (enable_events) {
                tu = tempunit.SelectedIndex;
                SetTempValue(globaldevicedata.delaytemp);
            }
        }
        
        /// <summary>
        /// Collects digits, '.', '-' and ',' (a comma becomes '.'), skips spaces, and stops at the
        /// first other character. Example: "21,5 °C" yields "21.5", and "68 °F" yields 68. It
        /// returns false when nothing parseable was collected.
        /// </summary>
        private bool GetTempFromString(ref string s, out float fval) {
            fval = 0f;
            string number = "";
            foreach (char ch in s) {
                if ((ch >= '0' && ch <= '9') || ch == '.' || ch == ',' || ch == '-') {
                    if (ch == ',') {
                        number += '.';
                    } else {
                        number += ch;
                    }
                } else if (ch != ' ') {
                    break;
                }
            }
            return float.TryParse(number, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out fval);
        }
        
        /// <summary>
        /// The value is in the displayed unit. Fahrenheit input is converted to Celsius and then
        /// clamped to -20..60. Example: 69 °F gives (69 − 32) × 0.5555556 ≈ 20.56 °C.
        /// </summary>
        private void ApplyTemp(float value) {
            if (tempunit.SelectedIndex == 1) {
                value = (value - 32f) * 0.5555556f;
            }
            if (value < -20f) {
                value = -20f;
            } else if (value > 60f) {
                value = 60f;
            }
            SetTempValue(value);
            WriteDelayTemp();
        }
        
        /// <summary>
        /// Steps are one degree in the displayed unit, since the text is parsed before any
        /// conversion. Text that cannot be parsed is reset to the stored temperature.
        /// </summary>
        private void tempvalue_ValueDown(object sender, System.Windows.RoutedEventArgs e) {
            float value;
            string text = tempvalue.Text;
            if (GetTempFromString(ref text, out value)) {
                ApplyTemp(value - 1f);
                return;
            }
            SetTempValue(globaldevicedata.delaytemp);
        }
        
        private void tempvalue_ValueUp(object sender, System.Windows.RoutedEventArgs e) {
            float value;
            string text = tempvalue.Text;
            if (GetTempFromString(ref text, out value)) {
                ApplyTemp(value + 1f);
                return;
            }
            SetTempValue(globaldevicedata.delaytemp);
        }
        
        private void tempvalue_ValueChanged(object sender, System.Windows.RoutedEventArgs e) {
            float value;
            string text = tempvalue.Text;
            if (GetTempFromString(ref text, out value)) {
                ApplyTemp(value);
                return;
            }
            SetTempValue(globaldevicedata.delaytemp);
        }
        
        /// <summary>
        /// Discards the user's edit by redisplaying the stored temperature.
        /// </summary>
        private void tempvalue_ValueCancelled(object sender, System.Windows.RoutedEventArgs e) {
            SetTempValue(globaldevicedata.delaytemp);
        }
    }
}
