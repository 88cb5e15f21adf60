/*
 * Shows and edits one master delay channel of a DSP device in two ways: as a speaker image dragged
 * across the canvas named diagram, and through a DelayControl, a delay unit combo box and a
 * temperature box. Every view reads and writes the shared globaldevicedata, where masterdelay[0]
 * holds bypass, unit and value and delaytemp holds the temperature in °C. Dragging and
 * DelayControl edits update that struct, send it through the native fnPtrCommand when hdev is
 * nonzero, move the speaker and ask bodeplot to recalculate. globaldevicedata and bodeplot must be
 * assigned before the control loads, because Loaded and the handlers dereference them.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Effects;
using System.Windows.Media.Imaging;
using System.Runtime.InteropServices;
using System.Globalization;
using ALSALIX;
namespace DSPControllerUI
{
    public partial class MasterDelayWindow : UserControl
    {
        // static routed commands - declared as static in order to expose
        // the routed commands via a fixed pointer to an object address

        public static RoutedCommand CopyDelayCommand = new RoutedCommand("CopyDelayCommand", typeof(LineArrayEQWindow));
        public static RoutedCommand PasteDelayCommand = new RoutedCommand("PasteDelayCommand", typeof(LineArrayEQWindow));
        public DEVICE globaldevicedata;
        /// <summary>
        /// The enable_events flag is false while SetDelayOptions selects combo entries in code, so
        /// the selection handlers do not convert or resend delays during that refresh.
        /// </summary>
        private int fingerprint = 0;
        private int tu = 0;
        private int channel = 0;		// current channel (master delay channel cant have more than one treater)
        public Bodeplot bodeplot;
        private bool enable_events = false;

        [DllImport("TGXDSPUI", EntryPoint = "fnPtrCommand")]
        private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref DSP.MDELAY ptr);
        [DllImport("TGXDSPUI", EntryPoint = "fnFloatCommand")]
        private static extern int fnFloatCommand(long h, CMD cmd, int c, int idx, float val);

        /// <summary>
        /// Full width of the drag track in milliseconds: a speaker at the right edge stands for
        /// 2000 ms, which matches XAxis.Stop set in the constructor.
        /// </summary>
        private float fDelayMax = (float)2000;
        private DragOperation drag = new DragOperation();

        public MasterDelayWindow()
        {
            InitializeComponent();

            // A tag of -1 and channel 0 start the drag state idle on the only channel;
            // diagram_MouseMove starts a drag only while drag.chan is above -1.
            drag.tag = -1;
            drag.chan = 0;
            delaycontrols[0] = delay1;
            speaker[0] = SpeakerGreen;
            uri[0] = "pack://application:,,,/ALSALIX;component/images/speakergreen.png";
            label[0] = label1;
            row[0] = row1;
            // Axis ticks every 500 up to 2000 line up with fDelayMax, so the speaker position and
            // the axis labels share one scale.
            XAxis.Step = (double)500;
            XAxis.Stop = (double)2000;
            // These strings are the combo items themselves, so selectEntry can select by
            // SelectedValue and convertEntryToDelayUnit can map SelectedItem.ToString() back to an
            // enum with the same literals.
            delayunit.Items.Add("ms");
            delayunit.Items.Add("ft");
            delayunit.Items.Add("in");
            delayunit.Items.Add("m");
            delayunit.Items.Add("cm");
            delayunit.Items.Add("us");
            delayunit.Items.Add("s");

        }

        public void setNrOfChannels()
        {


            {
                if (globaldevicedata.tgx == true)
                {
                    delaycontrols[0].Caption = globaldevicedata.tgxchannellabel[channel].ToUpper();
                }
                // The body runs only when nrofchannels is below 1; it hides the speaker and label
                // and removes their grid row.
                for (int i = globaldevicedata.nrofchannels; i < 1; i++)	// always 1 unused controls
                {
                    speaker[i].Visibility = label[i].Visibility = System.Windows.Visibility.Hidden;
                    labelgrid.RowDefinitions.Remove(row[i]);
                }

                grid.NY = globaldevicedata.nrofchannels;
                for (int i = 0; i < globaldevicedata.nrofchannels; i++)
                {
                    // Height and top split the track among the channels; with one channel and
                    // grid.Height 240, the speaker is (240-40)/2 = 100 high and sits at top 5.
                    speaker[i].Height = (grid.Height - 40) / (globaldevicedata.nrofchannels + 1);
                    speaker[i].SetValue(Canvas.TopProperty, 5.0 + i * (230.0 / globaldevicedata.nrofchannels));
                }

            }

        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            delaycontrols[0].channellabel.Style = (Style)this.FindResource("GreenLabelStyle");
            // Restores the unit and temperature combo selections with events off, then paints the
            // current channel's speaker image and position.
            SetDelayOptions();
            SetDelay(Channel);
        }

        DelayControl[] delaycontrols = new DelayControl[1];
        Image[] speaker = new Image[1];
        Label[] label = new Label[1];
        RowDefinition[] row = new RowDefinition[1];
        string[] uri = new string[1];
        string bypassimageuri = string.Format("pack://application:,,,/DSPControllerUI;component/images/speakergray.png");


        private void selectEntry(DSP.DELAYUNIT ival)
        {
            switch (ival)
            {
                case DSP.DELAYUNIT.MS: delayunit.SelectedValue = "ms"; break;
                // Sample units and unknown values have no combo entry, so nothing is selected;
                // convertEntryToDelayUnit then returns false and callers keep their MS default.
                case DSP.DELAYUNIT.SMP: delayunit.SelectedIndex = -1; break;
                case DSP.DELAYUNIT.FEET: delayunit.SelectedValue = "ft"; break;
                case DSP.DELAYUNIT.INCH: delayunit.SelectedValue = "in"; break;
                case DSP.DELAYUNIT.MTR: delayunit.SelectedValue = "m"; break;
                case DSP.DELAYUNIT.CM: delayunit.SelectedValue = "cm"; break;

                case DSP.DELAYUNIT.US: delayunit.SelectedValue = "us"; break;

                case DSP.DELAYUNIT.SEC: delayunit.SelectedValue = "s"; break;
                default: delayunit.SelectedIndex = -1; break;
            }
        }

        private bool convertEntryToDelayUnit(ref DSP.DELAYUNIT unit)
        {
            // Returns false if nothing is selected, because SelectedItem is then null.
            string s = delayunit.SelectedItem == null ? "" : delayunit.SelectedItem.ToString();
            switch (s)
            {
                case "ms":
                    unit = DSP.DELAYUNIT.MS;
                    return true;

                case "ft":
                    unit = DSP.DELAYUNIT.FEET;
                    return true;

                case "in":
                    unit = DSP.DELAYUNIT.INCH;
                    return true;

                case "m":
                    unit = DSP.DELAYUNIT.MTR;
                    return true;

                case "cm":
                    unit = DSP.DELAYUNIT.CM;
                    return true;

                case "us":
                    unit = DSP.DELAYUNIT.US;
                    return true;

                case "s":
                    unit = DSP.DELAYUNIT.SEC;
                    return true;
                default:
                    return false;
            }
        }

        public void SetDelayOptions()
        {
            enable_events = false;
            // tu remembers the temperature unit index chosen in tempunit_SelectionChanged, so it
            // survives a refresh of the options.
            tempunit.SelectedIndex = tu;
            selectEntry(globaldevicedata.masterdelay[0].unit);
            enable_events = true;
        }

        private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
        {
        }

        private void diagram_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Each time the view becomes visible it re-reads the temperature and the delay
            // settings from the shared globaldevicedata.
            if ((bool)e.NewValue)
            {
                SetTempValue(globaldevicedata.delaytemp);
                SetAllDelayControls();
            }
        }

        private void AddEffect()
        {
			System.Windows.Media.Color white = System.Windows.Media.Colors.White;
            DropShadowEffect drop = new DropShadowEffect();
            drop.Color = white;
            drop.ShadowDepth = 0;
            drop.BlurRadius = 6;
            // The glow goes on whichever speaker drag.chan points at, so drag.chan must be set
            // before this call.
            speaker[drag.chan].Effect = drop;
        }
        private void RemoveEffect()
        {
            speaker[drag.chan].Effect = null;
        }


        private void diagram_IsMouseDirectlyOverChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Tag holds the channel index as text; entering the image makes that channel current
            // and shows its delay in the DelayControl.
            Image s = sender as Image;
            int i = Int32.Parse(s.Tag.ToString());
            // Windows NT with major version 6 or higher gets the white drop-shadow glow; older
            // systems skip the effect altogether.
            bool vista = Environment.OSVersion.Platform == PlatformID.Win32NT && Environment.OSVersion.Version.Major >= 6;
            if ((bool)e.NewValue)
            {
                Channel = i;
                SetDelay(Channel);
                speaker[i].Cursor = Cursors.Hand;
                delaycontrols[0].channellabel.Foreground = new SolidColorBrush(Colors.Black);
                Color col;
                switch (i)
                {
                    case 0:
                        col = Color.FromRgb(3, 254, 3);
                        break;
                    case 1:
                        col = Color.FromRgb(254, 254, 3);
                        break;
                    case 2:
                        col = Color.FromRgb(254, 3, 3);
                        break;
                    case 3:
                        col = Color.FromRgb(3, 3, 254);
                        break;
                    case 4:
                        col = Color.FromRgb(3, 254, 254);
                        break;
                    case 5:
                        col = Color.FromRgb(254, 3, 254);
                        break;
                    case 6:
                        col = Color.FromRgb(244, 255, 244);
                        break;
                    case 7:
                        col = Color.FromRgb(128, 128, 128);
                        break;

                    default:
                        col = Color.FromRgb(255, 255, 255);
                        break;

                }
                SolidColorBrush brush = new SolidColorBrush(col);

                // Storing the hovered channel here is what lets a later mouse move with the left
                // button down begin dragging this speaker.
                drag.chan = i;
                if (vista)
                {
                    AddEffect();
                }
            }
            else if (!diagram.IsMouseCaptured)
            {
                delaycontrols[0].channellabel.Foreground = new SolidColorBrush(Colors.White);
                if (vista)
                {
                    // Clears a legacy BitmapEffect if one is set; otherwise removes the Effect
                    // glow that AddEffect applied.
                    if (speaker[drag.chan].BitmapEffect == null)
                    {
                        RemoveEffect();
                    }
                    else
                    {
                        speaker[drag.chan].BitmapEffect = null;
                    }
                }


            }



        }

        private void diagram_MouseMove(object sender, MouseEventArgs e)
        {
            Canvas c = sender as Canvas;
            Point pos = e.GetPosition(c);
            if (diagram.IsMouseCaptured)
            {
                if (e.LeftButton == System.Windows.Input.MouseButtonState.Pressed)
                {
                    double dif = pos.X - drag.X;
                    if (dif != 0.0)
                    {
                        // DelayInUnit takes seconds (UpdateDelayValues passes ms/1000), so 2.0f is
                        // the same two-second span as fDelayMax, given in the channel's unit and
                        // temperature.
                        float max = DSP.Delay.DelayInUnit(2.0f, globaldevicedata.masterdelay[drag.chan].unit, globaldevicedata.delaytemp);

                        double width = diagram.Width;
                        double width_of_speaker = speaker[0].Source.Width;
                        // Pixel offset maps onto the free track width; with unit ms, max 2000,
                        // diagram width 600 and a speaker 100 wide, a 50 px move adds 50*2000/500
                        // = 200 ms to the value recorded at drag start.
                        float val = (float)(drag.value + dif * max / (width - width_of_speaker));
                        if (val > max) { val = max; }			// max delay in ms
                        else if (val < 0) { val = 0; }
                        globaldevicedata.masterdelay[drag.chan].delayvalue = val;
                        // A zero handle means no device is attached; the local model and the
                        // display still follow the drag.
                        if (globaldevicedata.hdev != 0)
                        {
                            fnPtrCommand(globaldevicedata.hdev, CMD.MASTERDELAY, drag.chan, 0, ref globaldevicedata.masterdelay[drag.chan]);
                        }
                        // The DelayControl shows only the current channel, so it is refreshed just
                        // when the dragged channel is that one.
                        if (drag.chan == Channel)
                        {
                            delaycontrols[0].SetDelay(globaldevicedata.masterdelay[drag.chan].delayvalue);
                            delaycontrols[0].SetBypass(globaldevicedata.masterdelay[drag.chan].bypass);
                        }
                        UpdateSpeakerPosition(drag.chan);
                        bodeplot.CalculateFilter00(DATATYPE.MASTERDELAY, drag.chan);
                    }
                }
            }
            else
            {
                // The first move over a speaker with the left button pressed starts the drag. It
                // records the start X and delay so later moves add an offset to a fixed base
                // instead of accumulating rounding.
                if ((drag.chan > -1) && speaker[drag.chan].IsMouseDirectlyOver && (e.LeftButton == System.Windows.Input.MouseButtonState.Pressed))
                {
                    diagram.Cursor = Cursors.Hand;
                    drag.X = pos.X;
                    drag.value = globaldevicedata.masterdelay[drag.chan].delayvalue;
                    diagram.CaptureMouse();
                }
            }
        }
        private void UpdateSpeakerPosition(int c)
        {
            // The value is converted to milliseconds at the current temperature so every unit
            // lands on the same 0..2000 ms track; 500 ms on a 600-wide diagram with a 100-wide
            // speaker gives left = 0.25*500 = 125.
            float _delay60 = DSP.Delay.DelayInMS(globaldevicedata.masterdelay[c].delayvalue, globaldevicedata.masterdelay[c].unit, globaldevicedata.delaytemp);
            double width = diagram.Width;
            double width_of_speaker = speaker[0].Source.Width;
            Canvas.SetLeft(speaker[c], _delay60 / (double)fDelayMax * (width - width_of_speaker));
        }

        private void MouseButtonUp()
        {
            // Acts only when a drag holds capture, so a plain click release does nothing.
            if (diagram.IsMouseCaptured)
            {
                diagram.ReleaseMouseCapture();
                diagram.Cursor = Cursors.Arrow;
                bool vista = Environment.OSVersion.Platform == PlatformID.Win32NT && Environment.OSVersion.Version.Major >= 6;
                if (vista)
                {
                    if (speaker[drag.chan].BitmapEffect == null)
                    {
                        RemoveEffect();
                    }
                    else
                    {
                        speaker[drag.chan].BitmapEffect = null;
                    }
                }
                delaycontrols[0].channellabel.Foreground = new SolidColorBrush(Colors.White);
                speaker[drag.chan].Cursor = Cursors.Hand;
                // Snaps the speaker to the position computed from the stored value, after the
                // clamping done during the drag.
                UpdateSpeakerPosition(drag.chan);
            }
        }

        private void diagram_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            MouseButtonUp();
        }

        private void delay_Parameter(object sender, RoutedEventArgs e)
        {
            DelayParameterEventArgs args = e as DelayParameterEventArgs;
            DelayControl delay = sender as DelayControl;
            // The channel comes from the DelayControl's Tag, which the Channel setter keeps equal
            // to the current channel.
            int c = Int32.Parse(delay.Tag.ToString());

            // The image is reloaded only when bypass flips: gray while bypassed, the channel's own
            // image otherwise.
            if (globaldevicedata.masterdelay[c].bypass != args.delay.bypass)
            {
                globaldevicedata.masterdelay[c].bypass = args.delay.bypass;
                string u;
                if (args.delay.bypass)
                    u = bypassimageuri;
                else
                    u = uri[c];
                speaker[c].Source = new BitmapImage(new Uri(u));
            }
            // Unit and value are copied before the device call because fnPtrCommand reads the
            // whole struct by reference.
            globaldevicedata.masterdelay[c].unit = args.delay.unit;
            globaldevicedata.masterdelay[c].delayvalue = args.delay.delayvalue;

            if (globaldevicedata.hdev != 0)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.MASTERDELAY, c, 0, ref globaldevicedata.masterdelay[c]);
            }

            delaycontrols[0].SetDelay(globaldevicedata.masterdelay[c].delayvalue);			// display the delay value in the appropriate unit
            delaycontrols[0].SetBypass(globaldevicedata.masterdelay[c].bypass);

            UpdateSpeakerPosition(c);

            bodeplot.CalculateFilter00(DATATYPE.MASTERDELAY, drag.chan);
        }


        public void SetTempValue(float f)
        {
            globaldevicedata.delaytemp = f;
            if (tempunit.SelectedIndex == 0)
            {
                // delaytemp is always stored in °C; Fahrenheit is only for display, e.g. 20 °C
                // shows as 20*1.8+32 = 68 °F.
                tempvalue.Text = String.Format("{0} °C", Math.Round(globaldevicedata.delaytemp, 0));
            }
            else
            {
                tempvalue.Text = String.Format("{0} °F", Math.Round(globaldevicedata.delaytemp * 1.8 + 32, 0));
            }
        }


        public void SetDelay(int c)
        {
            // Only index 0 exists in the control arrays, so other channel numbers change nothing.
            if (c < 1)
            {
                // The DelayControl is refreshed only for the current channel, while the speaker
                // image and position are refreshed for any valid index.
                if (c == channel)
                {
                    delaycontrols[0].SetParameter(ref globaldevicedata.masterdelay[c]);
                }

                string s;
                if (globaldevicedata.masterdelay[c].bypass)
                {
                    s = bypassimageuri;
                }
                else
                {
                    s = uri[c];
                }
                speaker[c].Source = new BitmapImage(new Uri(s));
                UpdateSpeakerPosition(c);
            }
        }

        private void SetAllDelayControls()
        {
            // The unit combo follows channel 0's unit; with one channel this is the same struct
            // the DelayControl shows.
            selectEntry(globaldevicedata.masterdelay[0].unit);

            delaycontrols[0].SetParameter(ref globaldevicedata.masterdelay[channel]);
        }

        private void UpdateDelayValues(float oldtemp)
        {
            // If the combo has no selection, convertEntryToDelayUnit leaves this default, so
            // values are converted to milliseconds.
            DSP.DELAYUNIT new_unit = DSP.DELAYUNIT.MS;
            convertEntryToDelayUnit(ref new_unit);		// read out new unit choice at combo box
            for (int i = 0; i < 1; i++)			// convert to the new unit
            {
                // Converts through milliseconds at the old temperature and back at the current
                // one, so distance units keep the same time delay; the device sees the new values
                // only when the caller writes them.
                float _ms = DSP.Delay.DelayInMS(globaldevicedata.masterdelay[i].delayvalue, globaldevicedata.masterdelay[i].unit, oldtemp);
                globaldevicedata.masterdelay[i].unit = new_unit;
                globaldevicedata.masterdelay[i].delayvalue = DSP.Delay.DelayInUnit(_ms / 1000f, new_unit, globaldevicedata.delaytemp);
            }
        }

        private void WriteAllDelays()
        {
            // Sends each channel's struct to the device without checking hdev.
            for (int i = 0; i < 1; i++)
                fnPtrCommand(globaldevicedata.hdev, CMD.MASTERDELAY, i, 0, ref globaldevicedata.masterdelay[i]);
        }

        private void WriteDelayTemp()
        {
            // A result of 1 is taken as success and refreshes the display and delay controls;
            // other results leave the display as the caller set it.
            if (fnFloatCommand(globaldevicedata.hdev, CMD.DELAYTEMP, 0, 0, globaldevicedata.delaytemp) == 1)
            {

                SetTempValue(globaldevicedata.delaytemp);
                SetAllDelayControls();
            }
        }

        public int Channel
        {
            get { return channel; }
            set
            {
                channel = value;

                // The caption comes from the tgx or ipx label list depending on the device type,
                // indexed by the new channel.
                delaycontrols[0].Caption = globaldevicedata.tgx == true ? globaldevicedata.tgxchannellabel[channel].ToUpper() : globaldevicedata.ipxchannellabel[channel].ToUpper(); ;
                // The Tag written here is what delay_Parameter parses to know which channel an
                // edit belongs to.
                delaycontrols[0].Tag = channel;

                // Indexes 0 to 7 each pick a colour style; any other index keeps the previous
                // style.
                switch (channel)
                {

                    case 0:
                        delaycontrols[0].channellabel.Style = (Style)this.FindResource("GreenLabelStyle");
                        break;
                    case 1:
                        delaycontrols[0].channellabel.Style = (Style)this.FindResource("OrangeLabelStyle");
                        break;
                    case 2:
                        delaycontrols[0].channellabel.Style = (Style)this.FindResource("RedLabelStyle");
                        break;
                    case 3:
                        delaycontrols[0].channellabel.Style = (Style)this.FindResource("YellowLabelStyle");
                        break;
                    case 4:
                        delaycontrols[0].channellabel.Style = (Style)this.FindResource("LightBlueLabelStyle");
                        break;
                    case 5:
                        delaycontrols[0].channellabel.Style = (Style)this.FindResource("MagentaLabelStyle");
                        break;

                    case 6:
                        delaycontrols[0].channellabel.Style = (Style)this.FindResource("WhiteLabelStyle");
                        break;

                    case 7:
                        delaycontrols[0].channellabel.Style = (Style)this.FindResource("GrayLabelStyle");
                        break;

                }
                SetAllDelayControls();
            }
        }

        private void channel_Click(object sender, RoutedEventArgs e)
        {
            RadioButton r = sender as RadioButton;
            // The radio button's Tag holds the channel index as text; the Channel setter runs
            // before SetDelay so that SetDelay sees the new current channel.
            int c = Int32.Parse(r.Tag.ToString());
            Channel = c;
            SetDelay(c);
        }

        public void CopyDelayCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }
        public void CopyDelayCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        public void PasteDelayCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Paste is enabled only while the clipboard holds data in the DELAY format.
            e.CanExecute = Clipboard.ContainsData("DELAY");
        }
        public void PasteDelayCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        private void pastedelay_Click(object sender, RoutedEventArgs e)
        {
        }

        private void copydelay_Click(object sender, RoutedEventArgs e)
        {
        }


        private void delayunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Skips conversion while SetDelayOptions sets the selection in code.
            if (enable_events)
            {
                // Order matters: values are converted before the controls are refreshed and
                // written, so the device and the display get matching unit and value pairs.
                UpdateDelayValues(globaldevicedata.delaytemp);
                SetAllDelayControls();
                WriteAllDelays();
                DSP.DELAYUNIT new_unit = DSP.DELAYUNIT.MS;
                convertEntryToDelayUnit(ref new_unit);
                // Tells the axis which unit to use for its labels.
                XAxis.SetDelayUnit = new_unit;

            }
        }
        private void tempunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)
            {
                // Stores the index so SetDelayOptions can restore it, then redraws the same °C
                // value in the newly chosen unit.
                tu = tempunit.SelectedIndex;
                SetTempValue(globaldevicedata.delaytemp);
            }
        }

        /// <summary>
        /// Keeps digits, '.', '-' and ',' (as '.'), skips spaces and stops at the first other
        /// character, so "-3,5 °F" parses as -3.5 and text with no number fails to parse.
        /// </summary>
        private bool GetTempFromString(ref string s, out float fval)
        {
            fval = 0;
            string r = "";
            char[] cs = s.ToCharArray();
            foreach (char i in cs)
            {
                if ((i >= '0' && i <= '9') || (i == '.' || i == ',' || i == '-'))
                {
                    if (i == ',') r = r + '.';
                    else r = r + i;

                }
                else
                    if (i != ' ')
                {
                    break;
                }

            }
            return float.TryParse(r, NumberStyles.Float, CultureInfo.InvariantCulture, out fval);
        }


        private void tempvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            float fval;
            string k = tempvalue.Text;
            if (GetTempFromString(ref k, out fval))
            {
                // The step is one degree in the displayed unit, applied before converting
                // Fahrenheit back to °C; "68 °F" becomes 67, then (67-32)*5/9 ≈ 19.44 °C.
                fval = fval - 1.0f;
                if (tempunit.SelectedIndex == 1)
                {
                    fval = (fval - 32.0f) * (5.0f / 9.0f);
                }
                // The stored temperature is clamped to -20..60 °C whichever unit is shown.
                if (fval < -20)
                {
                    fval = -20;
                }
                else if (fval > 60)
                {
                    fval = 60;
                }
                SetTempValue(fval);
                WriteDelayTemp();
            }
            else
            {
                // Unparsable text is replaced by the last stored temperature.
                SetTempValue(globaldevicedata.delaytemp);
            }
        }

        private void tempvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            float fval;
            string k = tempvalue.Text;
            if (GetTempFromString(ref k, out fval))
            {
                // Same steps as tempvalue_ValueDown, but one displayed degree up.
                fval = fval + 1.0f;
                if (tempunit.SelectedIndex == 1)
                {
                    fval = (fval - 32.0f) * (5.0f / 9.0f);
                }
                if (fval < -20)
                {
                    fval = -20;
                }
                else if (fval > 60)
                {
                    fval = 60;
                }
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
            string k = tempvalue.Text;
            // The typed value is read in the displayed unit, converted to °C, clamped to -20..60
            // and then written to the device.
            if (GetTempFromString(ref k, out fval))
            {
                if (tempunit.SelectedIndex == 1)
                {
                    fval = (fval - 32.0f) * (5.0f / 9.0f);
                }
                if (fval < -20)
                {
                    fval = -20;
                }
                else if (fval > 60)
                {
                    fval = 60;
                }
                SetTempValue(fval);
                WriteDelayTemp();
            }
            else
            {
                SetTempValue(globaldevicedata.delaytemp);
            }


        }

        private void tempvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            // Cancelling an edit puts back the text for the stored temperature.
            SetTempValue(globaldevicedata.delaytemp);
        }


    }
}
