/*
 * Lets the user set a delay for each of up to eight output channels, by dragging a speaker image
 * sideways on a canvas or by editing the single delay control, and sets the air temperature and
 * units the delays are shown in. Values live in the shared device data (`globaldevicedata`); each
 * edit is written there first, then sent to the native library when the device handle is nonzero,
 * then redrawn and passed to the Bode plot. A drag takes three events in order: hovering a speaker
 * picks the channel, moving with the left button pressed captures the mouse and records the start,
 * and later moves change the delay until button-up releases it. `globaldevicedata` and `bodeplot`
 * must be assigned before the control is loaded or used.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using SolreNor;
using System.Windows.Threading;
using System.Runtime.InteropServices;
using System.Windows.Media.Effects;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for MasterDelayWindow.xaml
    /// </summary>

    public partial class MasterDelayWindow : UserControl
    {
        /// <summary>
        /// Sends one channel's delay record to the device, given by reference, with the command,
        /// channel `c` and sub-index (always 0 here).
        /// </summary>
        [DllImport("TGXRemoteAmpsUI")]
        static extern Int32 fnPtrCommand(Int64 h, CMD cmd, Int32 c, Int32 idx, ref DSP.MDELAY ptr);
        /// <summary>
        /// Sends one float value to the device; `WriteDelayTemp` treats a return of 1 as accepted.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI")]
        static extern Int32 fnFloatCommand(Int64 h, CMD cmd, Int32 c, Int32 idx, float val);

        /// <summary>
        /// Full travel of the speaker canvas in milliseconds: `UpdateSpeakerPosition` divides the
        /// delay in ms by this value.
        /// </summary>
        private float fDelayMax = 2000.0f;
        /// <summary>
        /// Drag state: `chan` is the hovered or dragged channel (-1 for none), `X` and `value` are
        /// the pointer X and delay when the capture began.
        /// </summary>
        private DragOperation drag = new DragOperation();

        private DelayControl[] delaycontrols = new DelayControl[1];
        /// <summary>
        /// These arrays are indexed by channel 0–7 in one colour order, which the label styles in
        /// the `Channel` setter also follow.
        /// </summary>
        private Image[] speaker = new Image[8];
        private Label[] label = new Label[8];
        private RowDefinition[] row = new RowDefinition[8];
        private string[] uri = new string[8];
        /// <summary>
        /// Image shown in place of a channel's coloured speaker while that channel is bypassed.
        /// </summary>
        private string bypassimageuri = string.Format("pack://application:,,,/DSPControllerUI;component/images/speakergray.png");

        /// <summary>
        /// Shared device data; every delay, the temperature and the device handle are read from and
        /// written to it.
        /// </summary>
        public DEVICE globaldevicedata;
        private int fingerprint;
        /// <summary>
        /// Selected temperature unit index: 0 shows °C, anything else °F (see `SetTempValue`).
        /// </summary>
        private int tu;
        private int channel;

        public RadioButton[] outp = new RadioButton[8];
        /// <summary>
        /// Recalculated after every delay change; must be set by the owner before any edit.
        /// </summary>
        public Bodeplot bodeplot;

        public static RoutedCommand CopyDelayCommand = new RoutedCommand("CopyDelayCommand", typeof(LineArrayEQWindow));
        public static RoutedCommand PasteDelayCommand = new RoutedCommand("PasteDelayCommand", typeof(LineArrayEQWindow));

        /// <summary>
        /// Binds the named XAML elements into channel-indexed arrays and fills the unit combo;
        /// nothing here reads device data.
        /// </summary>
        public MasterDelayWindow()
        {
            InitializeComponent();

            // -1 marks that no speaker is hovered or dragged.
            drag.tag = -1;
            drag.chan = -1;

            delaycontrols[0] = delay1;

            speaker[0] = SpeakerGreen;
            speaker[1] = SpeakerOrange;
            speaker[2] = SpeakerRed;
            speaker[3] = SpeakerYellow;
            speaker[4] = SpeakerLightBlue;
            speaker[5] = SpeakerMagenta;
            speaker[6] = SpeakerWhite;
            speaker[7] = SpeakerGray;

            uri[0] = string.Format("pack://application:,,,/SolreNor;component/images/speakergreen.png");
            uri[1] = string.Format("pack://application:,,,/SolreNor;component/images/speakerorange.png");
            uri[2] = string.Format("pack://application:,,,/SolreNor;component/images/speakerred.png");
            uri[3] = string.Format("pack://application:,,,/SolreNor;component/images/speakeryellow.png");
            uri[4] = string.Format("pack://application:,,,/SolreNor;component/images/speakerlightblue.png");
            uri[5] = string.Format("pack://application:,,,/SolreNor;component/images/speakermagenta.png");
            uri[6] = string.Format("pack://application:,,,/SolreNor;component/images/speakerwhite.png");
            uri[7] = string.Format("pack://application:,,,/SolreNor;component/images/speakergray.png");

            outp[0] = out1;
            outp[1] = out2;
            outp[2] = out3;
            outp[3] = out4;
            outp[4] = out5;
            outp[5] = out6;
            outp[6] = out7;
            outp[7] = out8;

            label[0] = label1;
            label[1] = label2;
            label[2] = label3;
            label[3] = label4;
            label[4] = label5;
            label[5] = label6;
            label[6] = label7;
            label[7] = label8;

            row[0] = row1;
            row[1] = row2;
            row[2] = row3;
            row[3] = row4;
            row[4] = row5;
            row[5] = row6;
            row[6] = row7;
            row[7] = row8;

            // Axis ticks every 500 up to 2000, matching the 2000 ms full travel.
            XAxis.Step = 500;
            XAxis.Stop = 2000;

            // These strings must stay identical to the cases in `selectEntry` and
            // `convertEntryToDelayUnit`.
            delayunit.Items.Add("ms");
            delayunit.Items.Add("ft");
            delayunit.Items.Add("in");
            delayunit.Items.Add("m");
            delayunit.Items.Add("cm");
            delayunit.Items.Add("us");
            delayunit.Items.Add("s");
        }

        /// <summary>
        /// Fits the view to the device's channel count; call after `globaldevicedata` is set.
        /// </summary>
        public void setNrOfChannels()
        {
            // Only these devices get their channel names copied onto the labels and radio buttons.
            if (globaldevicedata.tgx)
            {
                for (int i = 0; i < globaldevicedata.nrofchannels; i++)
                {
                    Label L = label[i];
                    RadioButton R = outp[i];

                    L.Content = R.Content = globaldevicedata.tgxchannellabel[i].ToUpper();
                }
                delaycontrols[0].Caption = globaldevicedata.tgxchannellabel[channel].ToUpper();
            }
   
            // Hides every channel from the count up to 8, and removes its row so the remaining
            // rows share the label grid.
            for (int i = globaldevicedata.nrofchannels; i < 8; i++)
            {
                Image I = speaker[i];
                Label L = label[i];
                RadioButton R = outp[i];

                Visibility v;               
                L.Visibility = v = R.Visibility = I.Visibility = Visibility.Hidden;

                labelgrid.RowDefinitions.Remove(row[i]);
            }
            grid.NY = globaldevicedata.nrofchannels;
            
            for (int i = 0; i < globaldevicedata.nrofchannels; i++)
            {            
                // Speakers are spread evenly over 230 units from top 5; with 4 channels the tops
                // are 5, 62.5, 120 and 177.5.
                speaker[i].Height = (grid.Height - 40) / (globaldevicedata.nrofchannels+1);                
                speaker[i].SetValue(Canvas.TopProperty, 5.0 + i * (230.0 / globaldevicedata.nrofchannels));
            }
        }


        /// <summary>
        /// Shows the stored unit and the current channel's delay once the control is loaded.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            delaycontrols[0].channellabel.Style = (Style)this.FindResource("GreenLabelStyle");
            SetDelayOptions();
            SetDelay(Channel);
        }

        /// <summary>
        /// Selects the combo text for a delay unit; an unknown unit clears the selection.
        /// </summary>
        void selectEntry(DSP.DELAYUNIT ival)
        {
            switch (ival)
            {
                case DSP.DELAYUNIT.MS:
                    delayunit.SelectedValue = "ms"; break;
                case DSP.DELAYUNIT.FEET:
                    delayunit.SelectedValue = "ft"; break;
                case DSP.DELAYUNIT.INCH:
                    delayunit.SelectedValue = "in"; break;
                case DSP.DELAYUNIT.MTR:
                    delayunit.SelectedValue = "m"; break;
                case DSP.DELAYUNIT.CM:
                    delayunit.SelectedValue = "cm"; break;
                case DSP.DELAYUNIT.US:
                    delayunit.SelectedValue = "us"; break;
                case DSP.DELAYUNIT.SEC:
                    delayunit.SelectedValue = "s"; break;
                default:
                    delayunit.SelectedIndex = -1;
                    break;
            }
        }

        /// <summary>
        /// Leaves `unit` unchanged and returns false when the selected text matches no case, so
        /// callers preset it to MS as a fallback.
        /// </summary>
        bool convertEntryToDelayUnit(ref DSP.DELAYUNIT unit)
        {
            string sStr = delayunit.SelectedItem.ToString();
            switch (sStr)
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

        // Set temperature and delay unit options
        bool enable_events = false;
        public void SetDelayOptions()
        {
            // Turns off the unit handlers while the combos are set in code. Otherwise selecting
            // the unit here would convert and resend all eight delays.
            enable_events = false;

            tempunit.SelectedIndex = tu;
            // Channel 0's unit stands for all channels, since changing the unit sets all eight to
            // the same unit.
            selectEntry(globaldevicedata.masterdelay[0].unit);
                       
            enable_events = true;
        }

        private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
        {
        }

        /// <summary>
        /// Each time the view becomes visible it redisplays the stored temperature and the selected
        /// channel's settings, so values changed elsewhere appear.
        /// </summary>
        private void diagram_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            bool b = (bool)e.NewValue;
            if (b)
            {
                SetTempValue(globaldevicedata.delaytemp);
                SetAllDelayControls();
            }
        }


        /// <summary>
        /// White glow with zero depth around the speaker in `drag.chan`; `drag.chan` must already
        /// be a valid index.
        /// </summary>
        void AddEffect()
        {
            DropShadowEffect MyEffect = new DropShadowEffect();
            MyEffect.Color = Colors.White;
            MyEffect.ShadowDepth = 0;
            MyEffect.BlurRadius = 6;
            speaker[drag.chan].Effect = MyEffect;

        }
        
        void RemoveEffect()
        {
            speaker[drag.chan].Effect = null;
        }

        /// <summary>
        /// The speaker's Tag holds its channel index; entering selects that channel, leaving clears
        /// the hover unless a drag holds the capture.
        /// </summary>
        private void diagram_IsMouseDirectlyOverChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            Image image = sender as Image;
            int ipos = int.Parse(image.Tag.ToString());
            bool e_effects = true;

            // Glow effects are only used on NT platforms with major version 6 or higher.
            if ((Environment.OSVersion.Platform != PlatformID.Win32NT) ||
                (Environment.OSVersion.Version.Major < 6))
                e_effects = false;
            
            if ((bool)e.NewValue)
            {

                // Hovering alone selects the channel and loads its values into the delay control.
                Channel = ipos;
                SetDelay(Channel);

                speaker[ipos].Cursor = Cursors.Hand;
                delaycontrols[0].channellabel.Foreground = new SolidColorBrush(Colors.Black);
                System.Windows.Media.Color c;
                switch (ipos)
                {
                    case 0:
                        c = System.Windows.Media.Color.FromRgb(3, 254, 3);
                        break;
                    case 1:        
                        c = System.Windows.Media.Color.FromRgb(254, 254, 3);
                        break;
                    case 2:
                        c = System.Windows.Media.Color.FromRgb(254, 3, 3);
                        break;                   
                    case 3:
                        c = System.Windows.Media.Color.FromRgb(3, 3, 254);
                        break;
                    case 4:
                        c = System.Windows.Media.Color.FromRgb(3,254,254);
                        break;
                    case 5:
                        c = System.Windows.Media.Color.FromRgb(254, 3, 254);
                        break;
                    case 6:
                        c = System.Windows.Media.Color.FromRgb(244, 255, 244);
                        break;                  
                    case 7:
                        c = System.Windows.Media.Color.FromRgb(128, 128, 128);
                        break;
                    default:
                        c = System.Windows.Media.Color.FromRgb(255, 255, 255);
                        break;
                }
                Brush wpfbrush = new SolidColorBrush(c);
                // Marks the channel a following drag will move.
                drag.chan = ipos;

                if(e_effects)
                   AddEffect();
            }
            else
            {
                // During a drag the mouse is captured, so leaving the image must not end the drag;
                // `MouseButtonUp` handles it then.
                if (!diagram.IsMouseCaptured)
                {                  
                    delaycontrols[0].channellabel.Foreground = new SolidColorBrush(Colors.White);
                    if (e_effects)
                    {
                        // Clears a legacy bitmap effect if one is set, otherwise the glow added by
                        // `AddEffect`.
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
        /// Without capture, pressing the button over a hovered speaker starts a drag; with capture,
        /// each move sets the delay from the distance moved since the start.
        /// </summary>
        private void diagram_MouseMove(object sender, MouseEventArgs e)
        {
            Canvas canvas = sender as Canvas;
            Point point = e.GetPosition(canvas);

            if (diagram.IsMouseCaptured)
            {
                if (e.LeftButton == MouseButtonState.Pressed)
                {
                    // Measured from the drag's start point, not the last move, so rounding does
                    // not build up.
                    double dx = point.X - drag.X;
                    if (dx != 0)
                    {                        
                        // The 2-second maximum expressed in this channel's unit, since
                        // `UpdateDelayValues` passes seconds as the first argument.
                        float m = (float)DSP.Delay.DelayInUnit((float)2.0, globaldevicedata.masterdelay[drag.chan].unit, globaldevicedata.delaytemp);                        
                        double width = diagram.Width;
                        double speakerwidth = (double)speaker[0].Source.Width;
                        // A move across the full travel width adds `m`: with width 600, speaker
                        // width 40 and m 2000, moving 56 px adds 56 × 2000 / 560 = 200.
                        float d = (float)(drag.value + (dx * m) / (width - speakerwidth) );
                        // Limits the delay to between 0 and the 2-second maximum.
                        if (d > m)
                            d = m;
                        else if (d < 0.0f)
                            d = 0.0f;
                        globaldevicedata.masterdelay[drag.chan].delayvalue = d;
                        // A zero handle means no device, so only the local data and the view
                        // change.
                        if (globaldevicedata.hdev != 0)
                        {
                            fnPtrCommand(globaldevicedata.hdev, CMD.MASTERDELAY, drag.chan, 0, ref globaldevicedata.masterdelay[drag.chan]);
                        }
                        // The delay control only shows the selected channel.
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
                // Recording the start value and X here lets later moves be relative to the drag
                // start.
                if (drag.chan > -1)
                {
                    if (e.LeftButton == MouseButtonState.Pressed)
                    {
                        diagram.Cursor = Cursors.Hand;
                        drag.X = point.X;
                        
                        drag.value = globaldevicedata.masterdelay[drag.chan].delayvalue;
                        diagram.CaptureMouse();
                    }

                }

            }
        }
        /// <summary>
        /// Places the speaker's left edge in proportion to its delay in ms: 500 ms on 560 px of
        /// travel gives 140 px.
        /// </summary>
        private void UpdateSpeakerPosition(int c)
        {
            float delay = DSP.Delay.DelayInMS(globaldevicedata.masterdelay[c].delayvalue, globaldevicedata.masterdelay[c].unit, globaldevicedata.delaytemp);
            double width = diagram.Width - (double)speaker[0].Source.Width;
            // The speaker's own width is subtracted so a 2000 ms delay puts its right edge at the
            // canvas edge.
            Canvas.SetLeft(speaker[c], ((double)delay / (double)(fDelayMax) * width));           
        }

        /// <summary>
        /// Ends a drag: releases capture, removes the glow and snaps the speaker to its stored
        /// delay.
        /// </summary>
        private void MouseButtonUp()
        {
            if (diagram.IsMouseCaptured)
            {
                diagram.ReleaseMouseCapture();
                diagram.Cursor = Cursors.Arrow;
                bool e_effects = true;

                if ((Environment.OSVersion.Platform != PlatformID.Win32NT) ||
                    (Environment.OSVersion.Version.Major < 6))
                    e_effects = false;

                if (e_effects)
                    if (speaker[drag.chan].BitmapEffect == null)
                        RemoveEffect();
                    else
                        speaker[drag.chan].BitmapEffect = null;


                delaycontrols[0].channellabel.Foreground = new SolidColorBrush(Colors.White);
                speaker[drag.chan].Cursor = Cursors.Hand;
                UpdateSpeakerPosition(drag.chan);
                // Keeps the channel hovered if the pointer is still over its speaker, since no
                // leave event fired during the capture.
                if (!speaker[drag.chan].IsMouseOver)
                    drag.chan = -1;
            }
        }

        private void diagram_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            MouseButtonUp();
        }

        /// <summary>
        /// Handles edits from the delay control, whose Tag holds the channel index set by the
        /// `Channel` setter.
        /// </summary>
        private void delay_Parameter(object sender, RoutedEventArgs e)
        {
            DelayParameterEventArgs di = e as DelayParameterEventArgs;
            DelayControl sndr = sender as DelayControl;

            int ipos = int.Parse(sndr.Tag.ToString());

            // The image is only reloaded when bypass actually changes.
            if (globaldevicedata.masterdelay[ipos].bypass != di.delay.bypass)
            {
                globaldevicedata.masterdelay[ipos].bypass = di.delay.bypass;

                string s;
                if (di.delay.bypass)
                    s = bypassimageuri;
                else
                    s = uri[ipos];
                speaker[ipos].Source = new BitmapImage(new Uri(s));
            }
            globaldevicedata.masterdelay[ipos].unit = di.delay.unit;
            globaldevicedata.masterdelay[ipos].delayvalue = di.delay.delayvalue;
            // After storing unit and value, the record is sent as one struct, then echoed back to
            // the control so it shows the stored values.
            if (globaldevicedata.hdev != 0)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.MASTERDELAY, ipos, 0, ref globaldevicedata.masterdelay[ipos]);
            }
            delaycontrols[0].SetDelay(globaldevicedata.masterdelay[ipos].delayvalue);
            delaycontrols[0].SetBypass(globaldevicedata.masterdelay[ipos].bypass);
            UpdateSpeakerPosition(ipos);
            bodeplot.CalculateFilter00(DATATYPE.MASTERDELAY, ipos);
        }

        /// <summary>
        /// Stores the temperature in °C and shows it rounded to whole degrees; in °F, 20 °C shows
        /// as 20 × 1.8 + 32 = 68 °F.
        /// </summary>
        public void SetTempValue(float f)
        {
            globaldevicedata.delaytemp = f;
            if (tempunit.SelectedIndex == 0)
                tempvalue.Text = Math.Round(globaldevicedata.delaytemp, 0) + " °C";
            else
                tempvalue.Text = Math.Round((globaldevicedata.delaytemp * 1.8) + 32.0, 0) + " °F";
        }

        /// <summary>
        /// Redraws one channel's speaker image and position; indexes of 8 or more are ignored.
        /// </summary>
        public void SetDelay(int c)
        {
            if (c < 8)
            {
                // The delay control only loads the channel it currently shows.
                if(c == channel)
                    delaycontrols[0].SetParameter(ref globaldevicedata.masterdelay[c]);

                string s;
                if (globaldevicedata.masterdelay[c].bypass)
                    s = bypassimageuri;
                else
                    s = uri[c];
                speaker[c].Source = new BitmapImage(new Uri(s));
                UpdateSpeakerPosition(c);
            }
        }
        /// <summary>
        /// Refreshes the unit combo from channel 0 and the delay control from the selected channel.
        /// </summary>
        private void SetAllDelayControls()
        {
            selectEntry(globaldevicedata.masterdelay[0].unit);            
            delaycontrols[0].SetParameter(ref globaldevicedata.masterdelay[channel]);
        }

        /// <summary>
        /// Converts all eight delays to the combo's unit by going through ms, so the time each one
        /// represents stays the same.
        /// </summary>
        void UpdateDelayValues(float oldtemp)
        {
            DSP.DELAYUNIT newUnit = DSP.DELAYUNIT.MS;
            convertEntryToDelayUnit(ref newUnit);

            for (int i = 0; i < 8; i++)
            {
                // The old value is read at `oldtemp` and the new one written at the current
                // temperature; ms / 1000 passes seconds to `DelayInUnit`.
                float ms = DSP.Delay.DelayInMS(globaldevicedata.masterdelay[i].delayvalue, globaldevicedata.masterdelay[i].unit, oldtemp);                
                globaldevicedata.masterdelay[i].unit = newUnit;
                globaldevicedata.masterdelay[i].delayvalue = DSP.Delay.DelayInUnit(ms / 1000, newUnit, globaldevicedata.delaytemp);                
            }            
        }

        /// <summary>
        /// Sends all eight channels' delay records to the device, one call per channel.
        /// </summary>
        void WriteAllDelays()
        {
            for (int i = 0; i < 8; i++)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.MASTERDELAY, i, 0, ref globaldevicedata.masterdelay[i]);               
            }            
        }

        /// <summary>
        /// Sends the temperature; only when the device returns 1 are the readout and delay controls
        /// refreshed.
        /// </summary>
        void WriteDelayTemp()
        {            
            if (fnFloatCommand(globaldevicedata.hdev, CMD.DELAYTEMP, 0, 0, globaldevicedata.delaytemp) == 1)
            {
                SetTempValue(globaldevicedata.delaytemp);
                SetAllDelayControls();
            }
        }

        /// <summary>
        /// Selecting a channel checks its radio button, points the delay control at it and gives
        /// its label the matching colour style; indexes are 0–7.
        /// </summary>
        public int Channel
        {
            get { return channel; }
            set
            {
                channel = value;
                outp[channel].IsChecked = true;                

                // The caption comes from one of two label sets, chosen by the device kind.
                delaycontrols[0].Caption = (globaldevicedata.tgx == true) ? globaldevicedata.tgxchannellabel[channel].ToUpper() : globaldevicedata.ipxchannellabel[channel].ToUpper();
                // `delay_Parameter` parses this Tag to know which channel an edit is for.
                delaycontrols[0].Tag = channel;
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

        /// <summary>
        /// The radio button's Tag holds the channel index.
        /// </summary>
        private void channel_Click(object sender, RoutedEventArgs e)
        {
            RadioButton o = sender as RadioButton;
            int ipos = int.Parse(o.Tag.ToString());

            Channel = ipos;
            SetDelay(ipos);
        }

        public void CopyDelayCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyDelayCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        /// <summary>
        /// Paste is only offered when the clipboard holds data in the "DELAY" format.
        /// </summary>
        public void PasteDelayCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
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

        /// <summary>
        /// Skipped while `SetDelayOptions` sets the combo in code; otherwise converts, redraws and
        /// sends all delays, then relabels the axis.
        /// </summary>
        private void delayunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if(enable_events)
            {
                // Must convert before `SetAllDelayControls`, so the control shows the values in
                // the new unit.
                UpdateDelayValues(globaldevicedata.delaytemp);
                SetAllDelayControls();
                WriteAllDelays();
                DSP.DELAYUNIT newUnit = DSP.DELAYUNIT.MS;
                convertEntryToDelayUnit(ref newUnit);
                XAxis.SetDelayUnit = newUnit;                
            }
        }

        /// <summary>
        /// Only changes the display unit; the stored temperature stays in °C.
        /// </summary>
        private void tempunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)
            {
                tu = tempunit.SelectedIndex;
                SetTempValue(globaldevicedata.delaytemp);
            }
        }

        /// <summary>
        /// Reads the leading number from the readout text: "21 °C" gives 21 and "-3,5 °C" gives
        /// -3.5, because spaces are skipped, a comma becomes a point and the first other character
        /// ends the scan.
        /// </summary>
        bool GetTempFromString(ref string s, out float fval)
        {
            fval = 0;
            string str = "";
            foreach(char c in s)
            {
                if ((c >= '0' && c <= '9') || c=='.' || c==',' || c=='-')
                { 
                    if(c==',')
                        str += '.';
                    else
                        str += c;
                }
                else
                    if (c != ' ')
                    break;
            }
            // An empty string fails to parse, so callers redisplay the stored temperature.
            return float.TryParse(str, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out fval);            
        }

        /// <summary>
        /// Lowers the temperature by one degree in the displayed unit, then stores it in °C,
        /// clamped, and sends it.
        /// </summary>
        private void tempvalue_ValueDown(object sender, RoutedEventArgs e)
        {            
            float temp;
            string s = tempvalue.Text;

            if (GetTempFromString(ref s, out temp))
            {
                // The step is taken before conversion, so in °F it is one Fahrenheit degree.
                temp--;

                // In °F the value is converted to °C: 69 °F gives (69 − 32) × 5 / 9 ≈ 20.56 °C,
                // which shows back as 69 °F.
                if (tempunit.SelectedIndex == 1)
                    temp = ((temp - 32.0f) * (5.0f / 9.0f));

                // The stored temperature is kept between -20 and 60 °C.
                if (temp < -20.0f)
                    temp = -20.0f;
                else if (temp > 60.0f)
                    temp = 60.0f;
                
                float oldtemp = globaldevicedata.delaytemp;
                SetTempValue(temp);
                WriteDelayTemp();                                 
            }               
            else
                SetTempValue(globaldevicedata.delaytemp);
        }

        /// <summary>
        /// Raises the temperature by one degree in the displayed unit, with the same conversion,
        /// clamp and send as `tempvalue_ValueDown`.
        /// </summary>
        private void tempvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            float temp;
            string s = tempvalue.Text;

            if (GetTempFromString(ref s, out temp))
            {
                temp++;

                if (tempunit.SelectedIndex == 1)
                    temp = ((temp - 32.0f) * (5.0f / 9.0f));

                if (temp < -20.0f)
                    temp = -20.0f;
                else if (temp > 60.0f)
                    temp = 60.0f;

                float oldtemp = globaldevicedata.delaytemp;
                SetTempValue(temp);
                WriteDelayTemp();
            }
            else
                SetTempValue(globaldevicedata.delaytemp);

        }

        /// <summary>
        /// Takes a typed temperature in the displayed unit, converts to °C, clamps to -20…60 and
        /// sends it; unreadable text restores the stored value.
        /// </summary>
        private void tempvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            float temp;
            string s = tempvalue.Text;

            if (GetTempFromString(ref s, out temp))
            {
                if (tempunit.SelectedIndex == 1)
                    temp = ((temp - 32.0f) * (5.0f / 9.0f));

                if (temp < -20.0f)
                    temp = -20.0f;
                else if (temp > 60.0f)
                    temp = 60.0f;

                float oldtemp = globaldevicedata.delaytemp;
                SetTempValue(temp);
                WriteDelayTemp();
            }
            else
                SetTempValue(globaldevicedata.delaytemp);

        }

        /// <summary>
        /// Drops the typed text and shows the stored temperature again.
        /// </summary>
        private void tempvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            SetTempValue(globaldevicedata.delaytemp);
        }
    }
}
