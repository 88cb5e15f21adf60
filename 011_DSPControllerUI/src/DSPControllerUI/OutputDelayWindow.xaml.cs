/*
 * Runs a WPF panel for editing output delay and the air temperature used to convert delay units.
 * Speaker images on a canvas sit at a horizontal position set by their delay and can be dragged. A
 * single DelayControl edits the selected channel, and two combo boxes pick the delay unit and the
 * temperature unit. Every edit lands in the shared globaldevicedata model, goes to the device
 * through the native fnPtrCommand/fnFloatCommand entry points (the drag and parameter paths only
 * when hdev is nonzero), and then refreshes speaker positions and the Bode plot. enable_events
 * stays false while the code sets combo selections itself, so those changes don't convert or
 * rewrite delays.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Media.Effects;
using ALSALIX;
using IRISAudio;

namespace DSPControllerUI
{
    public partial class OutputDelayWindow : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Sends one channel's delay record to the device; the struct is passed by ref so the
        /// native side receives the model's own element. Its return value is not checked by the
        /// callers here.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("TGXDSPUI", EntryPoint = "fnPtrCommand")]
        static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref DSP.MDELAY ptr);

        /// <summary>
        /// Sends a single float setting; WriteDelayTemp treats a return of 1 as success.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("TGXDSPUI", EntryPoint = "fnFloatCommand")]
        static extern int fnFloatCommand(long h, CMD cmd, int c, int idx, float val);

        public static RoutedCommand CopyDelayCommand = new RoutedCommand("CopyDelayCommand", typeof(LineArrayEQWindow));
        public static RoutedCommand PasteDelayCommand = new RoutedCommand("PasteDelayCommand", typeof(LineArrayEQWindow));

        /// <summary>
        /// Full-scale delay of the speaker track: a delay of fDelayMax ms puts a speaker at the
        /// right end of the canvas. XAxis.Stop is set to the same 20 in the constructor so the axis
        /// matches the track.
        /// </summary>
        float fDelayMax = 20; // total delay used for display in ms

        // dragging delay position
        private ALSALIX.DragOperation drag = new ALSALIX.DragOperation();

        /// <summary>
        /// Shared device model. hdev is the device handle; when it is 0 the drag and parameter
        /// handlers change only the model and the UI.
        /// </summary>
        public DEVICE globaldevicedata;

        /// <summary>
        /// Per-channel arrays indexed by channel number; speaker, label, row and uri must all have
        /// the same length, and the loops below assume it covers nrofchannels.
        /// </summary>
        private DelayControl[] delaycontrols = new DelayControl[1];
        private Image[] speaker = new Image[1];
        private Label[] label = new Label[1];
        private RowDefinition[] row = new RowDefinition[1];
        /// <summary>
        /// Image URI for each channel's active state; bypassimageuri replaces it while that channel
        /// is bypassed.
        /// </summary>
        private string[] uri = new string[1];

        string bypassimageuri = string.Format("pack://application:,,,/DSPControllerUI;component/images/speakergray.png");
        int fingerprint;
        /// <summary>
        /// Index of the temperature unit (0 = °C, 1 = °F) that SetDelayOptions restores into
        /// tempunit.
        /// </summary>
        int tu;
        /// <summary>
        /// Channel shown in the single DelayControl; set through the Channel property so caption,
        /// tag and style follow.
        /// </summary>
        int channel;
        /// <summary>
        /// Must be assigned before any delay edit, because the drag and parameter handlers call
        /// CalculateFilter00 on it.
        /// </summary>
        public Bodeplot bodeplot;
        /// <summary>
        /// Guards the combo-box handlers; false until SetDelayOptions has set the initial
        /// selections.
        /// </summary>
        bool enable_events = false;
       
        public OutputDelayWindow()
        {
            InitializeComponent();

            // Sets drag.tag to -1 and drag.chan to 0, so the hover and move handlers always find a
            // valid speaker index before any hover.
            drag.tag = -1;
            drag.chan = 0;
            
            delaycontrols[0] = delay1;
            speaker[0] = SpeakerGreen;
            uri[0] = string.Format("pack://application:,,,/ALSALIX;component/images/speakergreen.png");
            label[0] = label1;
            row[0] = row1;
           
            // Axis ticks every 5 up to 20, matching the 20 ms fDelayMax of the speaker track.
            XAxis.Step = 5;
            XAxis.Stop = 20;
            
            // The strings added here must match the ones selectEntry and convertEntryToDelayUnit
            // compare against, or a unit can't be selected or read back.
            delayunit.Items.Add("ms");
            delayunit.Items.Add("ft");
            delayunit.Items.Add("in");
            delayunit.Items.Add("m");
            delayunit.Items.Add("cm");
            delayunit.Items.Add("us");
            delayunit.Items.Add("s");
        }

        /// <summary>
        /// Lays out the channel rows for globaldevicedata.nrofchannels: it relabels channels, hides
        /// unused slots and spaces the speaker images vertically. globaldevicedata must be set
        /// before this is called.
        /// </summary>
        public void setNrOfChannels()
        {
            int i;

            // Labels are only replaced from tgxchannellabel when tgx is set; otherwise the XAML
            // labels stay.
            if (globaldevicedata.tgx)
            {
                for (i = 0; i < globaldevicedata.nrofchannels ; i++)
                {
                    label[i].Content = globaldevicedata.tgxchannellabel[i].ToUpper();
                }
                delaycontrols[0].Caption = globaldevicedata.tgxchannellabel[channel].ToUpper();
            }

            // Hides the slots from nrofchannels up to the single slot the arrays hold; with
            // nrofchannels = 0 it hides slot 0, with 1 or more it does nothing.
            for (i = globaldevicedata.nrofchannels; i < 1; i++)
            {
                speaker[i].Visibility = System.Windows.Visibility.Hidden;
                label[i].Visibility = System.Windows.Visibility.Hidden;
                labelgrid.RowDefinitions.Remove(row[i]);
            }

            grid.NY = globaldevicedata.nrofchannels;

            
            for (i = 0; i < globaldevicedata.nrofchannels; i++)
            {
                // Speaker height shares the grid height minus 40 among nrofchannels + 1 parts, and
                // tops are spaced over 230 units from y = 5. Example: grid.Height 280 and 1
                // channel give height 120 and top 5; 4 channels give height 48 and tops 5, 62.5,
                // 120 and 177.5.
                speaker[i].Height = (grid.Height - 40) / (globaldevicedata.nrofchannels + 1);
                Canvas.SetTop(speaker[i], 5 + i * (230.0 / globaldevicedata.nrofchannels));
            }
        }

        /// <summary>
        /// SetDelayOptions runs first so that the combo selections made with events off are in
        /// place before SetDelay shows the current channel.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            delaycontrols[0].channellabel.Style = (System.Windows.Style)this.FindResource("GreenLabelStyle");

            SetDelayOptions();
            SetDelay(channel);
        }

        #region Delay

        /// <summary>
        /// Selects the delay-unit combo entry for a device unit. SMP and any unknown value clear
        /// the selection (index -1), so convertEntryToDelayUnit then reports no unit.
        /// </summary>
        private void selectEntry(DSP.DELAYUNIT ival)
        {
            switch (ival)
            {
                case DSP.DELAYUNIT.MS:
                    {
                        delayunit.SelectedValue = "ms";
                    }
                    break;

                case DSP.DELAYUNIT.SMP:
                    {
                        // obsolete
                        delayunit.SelectedIndex = -1;
                    }
                    break;

                case DSP.DELAYUNIT.FEET:
                    {
                        delayunit.SelectedValue = "ft";
                    }
                    break;

                case DSP.DELAYUNIT.INCH:
                    {
                        delayunit.SelectedValue = "in";
                    }
                    break;

                case DSP.DELAYUNIT.MTR:
                    {
                        delayunit.SelectedValue = "m";
                    }
                    break;

                case DSP.DELAYUNIT.CM:
                    {
                        delayunit.SelectedValue = "cm";
                    }
                    break;

                case DSP.DELAYUNIT.US:
                    {
                        delayunit.SelectedValue = "us";
                    }
                    break;

                case DSP.DELAYUNIT.SEC:
                    {
                        delayunit.SelectedValue = "s";
                    }
                    break;

                default:
                    {
                        delayunit.SelectedIndex = -1;
                    }
                    break;
            }
        }


        /// <summary>
        /// Reads the selected combo string back into a device unit. It returns false and leaves
        /// unit untouched when nothing is selected or the text matches no case, so callers pre-set
        /// a default.
        /// </summary>
        private bool convertEntryToDelayUnit(ref DSP.DELAYUNIT unit)
        {
            if (delayunit.SelectedItem == null)
                return false;

            string s = delayunit.SelectedItem.ToString();

            switch (s)
            {
                case "ms":
                    {
                        unit = DSP.DELAYUNIT.MS;
                        return true;
                    }

                case "ft":
                    {
                        unit = DSP.DELAYUNIT.FEET;
                        return true;
                    }

                case "in":
                    {
                        unit = DSP.DELAYUNIT.INCH;
                        return true;
                    }

                case "m":
                    {
                        unit = DSP.DELAYUNIT.MTR;
                        return true;
                    }

                case "cm":
                    {
                        unit = DSP.DELAYUNIT.CM;
                        return true;
                    }

                case "us":
                    {
                        unit = DSP.DELAYUNIT.US;
                        return true;
                    }

                case "s":
                    {
                        unit = DSP.DELAYUNIT.SEC;
                        return true;
                    }
            }

            return false;
        }
        #endregion
      
        /// <summary>
        /// Restores the temperature unit from tu and the delay unit from channel 0's stored unit.
        /// Events are off meanwhile so these selections don't run the conversion and write path of
        /// the change handlers; they end on, which arms those handlers.
        /// </summary>
        public void SetDelayOptions()
        {
            enable_events = false;

            tempunit.SelectedIndex = tu;
            // Channel 0's unit stands for the whole panel; UpdateDelayValues gives every slot the
            // same unit.
            selectEntry(globaldevicedata.outputdelay[0].unit);

            enable_events = true;
        }

 
        private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
        {
        }

        /// <summary>
        /// Each time the panel becomes visible, it reloads the temperature text and the delay
        /// control from the model.
        /// </summary>
        private void diagram_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue == true)
            {
                SetTempValue(globaldevicedata.delaytemp);
                SetAllDelayControls();
            }
        }


        /// <summary>
        /// Puts a white zero-depth glow on the speaker in drag.chan, so drag.chan must already
        /// point at the hovered channel.
        /// </summary>
        void AddEffect()
        {
            DropShadowEffect myEffect = new DropShadowEffect();
            myEffect.Color = Colors.White;
            myEffect.ShadowDepth = 0;
            myEffect.BlurRadius = 6;
            
            speaker[drag.chan].Effect = myEffect;
        }

        void RemoveEffect()
        {
            speaker[drag.chan].Effect = null;
        }


        /// <summary>
        /// Hover handler for a speaker image. The image Tag holds its channel index. On entering,
        /// it selects that channel and records it in drag.chan so a later move with the button held
        /// starts a drag. On leaving, it restores the label only if no drag holds the mouse
        /// capture.
        /// </summary>
        private void diagram_IsMouseDirectlyOverChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            Image img = sender as Image;
            int i = Int32.Parse(img.Tag.ToString());
            // True on the Windows NT platform with major OS version 6 or later; the glow effect is
            // only added and removed under this test.
            bool bWin7 = System.Environment.OSVersion.Platform == PlatformID.Win32NT &&System.Environment.OSVersion.Version.Major >= 6;

            if ((bool)e.NewValue == true )
            {
                // Setting Channel updates caption, tag, style and control values; SetDelay then
                // refreshes the speaker image and position.
                Channel = i;
                SetDelay(Channel);
                speaker[i].Cursor = Cursors.Hand;
                delaycontrols[0].channellabel.Foreground = new SolidColorBrush(Colors.Black);
                Color color;

                switch (i)
                {
                    case 0:
                        color = Color.FromRgb(3, 254, 3);
                        break;

                    case 1:
                        color = Color.FromRgb(254, 254, 3);
                        break;

                    case 2:
                        color = Color.FromRgb(254, 3, 3);
                        break;

                    case 3:
                        color = Color.FromRgb(3, 3, 254);
                        break;

                    case 4:
                        color = Color.FromRgb(3, 254, 254);
                        break;

                    case 5:
                        color = Color.FromRgb(254, 3, 254);
                        break;

                    case 6:
                        color = Color.FromRgb(244, 255, 244);

                        break;

                    case 7:
                        color = Color.FromRgb(128, 128, 128);

                        break;

                    default:
                        color = Color.FromRgb(255, 255, 255);
                        break;
                }
                SolidColorBrush _brush = new SolidColorBrush(color);

                // Records the hovered channel for diagram_MouseMove, which starts a drag only on
                // the speaker stored here.
                drag.chan = i;

                if (bWin7)
                {
                    AddEffect();
                }
            }
            else
            {
                // While the canvas holds capture, a drag is running and the cursor may leave the
                // image, so highlight and label stay until MouseButtonUp.
                if (diagram.IsMouseCaptured == false)
                {
                    delaycontrols[0].channellabel.Foreground = new SolidColorBrush(Colors.White);
 
                    if (bWin7 == true )
                    {
                        // An effect set through the BitmapEffect property is cleared directly;
                        // otherwise the Effect glow from AddEffect is removed.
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
        }



        #region Mouse events
        /// <summary>
        /// Drives the drag. Without capture, a move with the left button held over the hovered
        /// speaker records the start point and captures the mouse. With capture, each move turns
        /// the cursor offset into a new delay, stores it, sends it and redraws.
        /// </summary>
        private void diagram_MouseMove(object sender, MouseEventArgs e)
        {
            Canvas c = sender as Canvas;
            Point cursor = e.GetPosition(c);

            // Positions at or beyond the canvas width are ignored, so the delay never follows a
            // cursor past the right edge.
            if (cursor.X >= diagram.Width)
            {
                return;
            }

            if (diagram.IsMouseCaptured == true)
            {
                if (e.LeftButton == MouseButtonState.Pressed)
                {
                    double dx = (cursor.X - drag.X);

                    if (dx != 0)
                    {
                        // Maximum drag value in the channel's unit at the current temperature.
                        // 0.02 is passed where UpdateDelayValues passes milliseconds divided by
                        // 1000, so it is the 20 ms of fDelayMax expressed in that unit.
                        float fMaxDelayInMS = DSP.Delay.DelayInUnit(0.02f, globaldevicedata.outputdelay[drag.chan].unit, globaldevicedata.delaytemp);
                        double width = diagram.Width;
                        double sz = speaker[0].Source.Width;
                        // Offset is measured from the capture start, not the previous move, so
                        // rounding does not accumulate. Example: canvas 520 wide, speaker image 20
                        // wide, unit ms: a 500-pixel track spans 20 ms, so dx = 50 adds 2 ms to
                        // the starting value; the result is clamped to 0 to max.
                        float fNewValue = (float)(drag.value + dx * fMaxDelayInMS / (diagram.Width - speaker[0].Source.Width));
                        if (fNewValue < 0.0f)
                            fNewValue = 0.0f;
                        else if (fNewValue > fMaxDelayInMS)
                            fNewValue = fMaxDelayInMS;

                        globaldevicedata.outputdelay[drag.chan].delayvalue = fNewValue;

                        if (globaldevicedata.hdev != 0)
                        {
                            fnPtrCommand(globaldevicedata.hdev, CMD.OUTPUTDELAY, drag.chan, 0, ref globaldevicedata.outputdelay[drag.chan]);
                        }

                        // The single DelayControl shows only the selected channel, so it is
                        // refreshed only when the dragged channel is that one.
                        if (drag.chan == channel)
                        {
                            delaycontrols[0].SetDelay(globaldevicedata.outputdelay[drag.chan].delayvalue);
                            delaycontrols[0].SetBypass(globaldevicedata.outputdelay[drag.chan].bypass);
                        }

                        UpdateSpeakerPosition(drag.chan);
                        bodeplot.CalculateFilter00(DATATYPE.OUTPUTDELAY, drag.chan);
                    }
                }
            }
            else if (drag.chan > -1 && speaker[drag.chan].IsMouseDirectlyOver)
            {
                if (e.LeftButton == MouseButtonState.Pressed)
                {
                    diagram.Cursor = Cursors.Hand;
                    // Capture starts on the first move with the button held over the speaker
                    // that the hover handler put in drag.chan, not on button down.
                    drag.X = cursor.X;
                    drag.value = globaldevicedata.outputdelay[drag.chan].delayvalue;
                    diagram.CaptureMouse();
                }
            }
        }

        /// <summary>
        /// Places a speaker horizontally in proportion to its delay in ms. Example: 10 ms with
        /// fDelayMax 20 and a 500-pixel track puts it at x = 250. Delays above 20 ms place it past
        /// the track.
        /// </summary>
        private void UpdateSpeakerPosition(int c)
        {
            if (globaldevicedata == null)
            {
                return;
            }

            float fDelay = DSP.Delay.DelayInMS(globaldevicedata.outputdelay[c].delayvalue, globaldevicedata.outputdelay[c].unit, globaldevicedata.delaytemp);
            double width = diagram.Width - speaker[0].Source.Width;
            // Width uses speaker[0]'s image, so every channel image is assumed to be the same
            // width as the first.
            speaker[c].SetValue(Canvas.LeftProperty, fDelay / fDelayMax * width);
        }

        /// <summary>
        /// Ends a drag: it releases capture, removes the glow and puts the speaker back at the
        /// position computed from the stored delay. It does nothing when no capture is held.
        /// </summary>
        private void MouseButtonUp()
        {
            if (diagram.IsMouseCaptured == true)
            {
                diagram.ReleaseMouseCapture();
                diagram.Cursor = Cursors.Arrow;

                bool bWin7 = System.Environment.OSVersion.Platform == PlatformID.Win32NT && System.Environment.OSVersion.Version.Major >= 6;

                if (bWin7 == true)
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

                // if mouse is no longer over the channel that was dragged
                delaycontrols[0].channellabel.Foreground = new SolidColorBrush(Colors.White);

                speaker[drag.chan].Cursor = Cursors.Hand;

                UpdateSpeakerPosition(drag.chan);
            }
        }
        private void diagram_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            MouseButtonUp();
        }

        #endregion
        /// <summary>
        /// Applies a change raised by the DelayControl. The control's Tag, set by the Channel
        /// setter, gives the channel index. It swaps the speaker image when bypass toggles, stores
        /// and sends the new record, echoes it back into the control and redraws.
        /// </summary>
        private void delay_Parameter(object sender, RoutedEventArgs e)
        {
            DelayParameterEventArgs Args = e as DelayParameterEventArgs;
            DelayControl d = sender as DelayControl;
            int c = int.Parse(d.Tag.ToString());


            // The image is reloaded only when bypass actually changes, not on every value edit.
            if (globaldevicedata.outputdelay[c].bypass != Args.delay.bypass)
            {
                string u = "";

                if (Args.delay.bypass)
                {
                    u = bypassimageuri;
                }
                else
                {
                    u = uri[c];
                }

                speaker[c].Source = new BitmapImage(new Uri(u));
            }

            // The model element is replaced first, so the device call and the echo below both use
            // the new record.
            globaldevicedata.outputdelay[c] = Args.delay;

            if (globaldevicedata.hdev != 0)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.OUTPUTDELAY, c, 0, ref globaldevicedata.outputdelay[c]);
            }

            delaycontrols[0].SetDelay(globaldevicedata.outputdelay[c].delayvalue);
            delaycontrols[0].SetBypass(globaldevicedata.outputdelay[c].bypass);

            UpdateSpeakerPosition(c);
            bodeplot.CalculateFilter00(DATATYPE.OUTPUTDELAY, c);
        }


        


        /// <summary>
        /// Stores a temperature in °C into the model and shows it rounded to whole degrees in the
        /// selected unit. Example: 20.56 °C shows as "21 °C", or as "69 °F" after 20.56 × 1.8 + 32
        /// = 69.0.
        /// </summary>
        public void SetTempValue(float f)
        {
            globaldevicedata.delaytemp = f;

            if (tempunit.SelectedIndex == 0)
            {
                tempvalue.Text = Math.Round(globaldevicedata.delaytemp, 0) + " °C"; 
            }
            else
            {
                tempvalue.Text = Math.Round(globaldevicedata.delaytemp * 1.8 + 32, 0) + " °F";; 
            }
        }

        /// <summary>
        /// Refreshes one channel's speaker image and position. It loads the channel's record into
        /// the control only when c is the selected channel.
        /// </summary>
        public void SetDelay(int c)
        {
            if (c == channel)
                delaycontrols[0].SetParameter(ref globaldevicedata.outputdelay[c]);

            string u = "";

            if (globaldevicedata.outputdelay[c].bypass)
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

        /// <summary>
        /// Reselects the delay unit from channel 0 and loads the selected channel's record into the
        /// control.
        /// </summary>
        private void SetAllDelayControls()
        {
            selectEntry(globaldevicedata.outputdelay[0].unit);
            delaycontrols[0].SetParameter(ref globaldevicedata.outputdelay[channel]);
        }

       
        /// <summary>
        /// Moves every delay into the unit selected in the combo while keeping its time: each value
        /// goes to ms using its old unit and oldtemp, then into the new unit at the current
        /// temperature. With no selection, the default MS is kept. The caller passes the current
        /// temperature, so only the unit changes.
        /// </summary>
        private void UpdateDelayValues(float oldtemp)
        {
            DSP.DELAYUNIT outputdelayunit = DSP.DELAYUNIT.MS;

            convertEntryToDelayUnit(ref outputdelayunit);

            for (int i = 0; i < 1; i++)
            {
                float tempdelay = DSP.Delay.DelayInMS(globaldevicedata.outputdelay[i].delayvalue, globaldevicedata.outputdelay[i].unit, oldtemp);
                globaldevicedata.outputdelay[i].unit = outputdelayunit;
                globaldevicedata.outputdelay[i].delayvalue = DSP.Delay.DelayInUnit((float)(tempdelay / 1000.0), outputdelayunit, globaldevicedata.delaytemp);
            }
        }




        /// <summary>
        /// Sends every channel's delay record to the device, used after a unit change rewrote them
        /// all.
        /// </summary>
        private void WriteAllDelays()
        {
            for (int i = 0; i < 1; i++)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.OUTPUTDELAY, i, 0, ref globaldevicedata.outputdelay[i]);
            }
        }

        /// <summary>
        /// Sends the model temperature to the device; only on a return of 1 does it redraw the
        /// temperature text and the delay control.
        /// </summary>
        private void WriteDelayTemp()
        {
            if (fnFloatCommand(globaldevicedata.hdev, CMD.DELAYTEMP, 0, 0, globaldevicedata.delaytemp) == 1)
            {
                SetTempValue(globaldevicedata.delaytemp);
                SetAllDelayControls();
            }
        }


        /// <summary>
        /// Setting it makes a channel the one shown in the DelayControl. It sets the caption from
        /// tgxchannellabel or ipxchannellabel, stores the index in Tag for delay_Parameter, picks a
        /// colour style for channels 0 to 7 (other indices keep the previous style) and reloads the
        /// control.
        /// </summary>
        public int Channel
        {
            set
            {
                channel = value;
                delaycontrols[0].Caption = globaldevicedata.tgx ? globaldevicedata.tgxchannellabel[channel].ToUpper() : globaldevicedata.ipxchannellabel[channel].ToUpper();
                delaycontrols[0].Tag = channel;
                switch (channel)
                {
                    case 0:
                        delaycontrols[0].channellabel.Style = (System.Windows.Style)this.FindResource("GreenLabelStyle");
                        break;
                    case 1:
                        delaycontrols[0].channellabel.Style = (System.Windows.Style)this.FindResource("OrangeLabelStyle");
                        break;
                    case 2:
                        delaycontrols[0].channellabel.Style = (System.Windows.Style)this.FindResource("RedLabelStyle");
                        break;
                    case 3:
                        delaycontrols[0].channellabel.Style = (System.Windows.Style)this.FindResource("YellowLabelStyle");
                        break;
                    case 4:
                        delaycontrols[0].channellabel.Style = (System.Windows.Style)this.FindResource("LightBlueLabelStyle");
                        break;
                    case 5:
                        delaycontrols[0].channellabel.Style = (System.Windows.Style)this.FindResource("MagentaLabelStyle");
                        break;
                    case 6:
                        delaycontrols[0].channellabel.Style = (System.Windows.Style)this.FindResource("WhiteLabelStyle");
                        break;
                    case 7:
                        delaycontrols[0].channellabel.Style = (System.Windows.Style)this.FindResource("GrayLabelStyle");
                        break;
                    default:
                        break;
                }
                
                SetAllDelayControls();
            }

            get
            {
                return channel;
            }

        }

        /// <summary>
        /// A channel radio button's Tag carries its channel index; selecting it works like hovering
        /// its speaker, minus the drag set-up.
        /// </summary>
        private void channel_Click(object sender, RoutedEventArgs e)
        {
            int i = Int32.Parse((sender as RadioButton).Tag.ToString());

            Channel = i;
            SetDelay(i);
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
            // Paste is offered only while the clipboard holds data in the "DELAY" format.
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
        /// When the user picks a new delay unit, it converts all stored delays to it, reloads the
        /// control, writes every channel to the device and relabels the axis. The model unit now
        /// equals the selected entry, so the selectEntry call inside SetAllDelayControls reselects
        /// the same item.
        /// </summary>
        private void delayunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events == true)
            {
                UpdateDelayValues(globaldevicedata.delaytemp);
                SetAllDelayControls();
                WriteAllDelays();

                DSP.DELAYUNIT outputdelayunit = DSP.DELAYUNIT.MS;

                convertEntryToDelayUnit(ref outputdelayunit);
                XAxis.SetDelayUnit = outputdelayunit;
            }
        }

        /// <summary>
        /// Remembers the chosen temperature unit in tu and redraws the text from the °C value held
        /// in the model.
        /// </summary>
        private void tempunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events == true)
            {
                tu = tempunit.SelectedIndex;
                SetTempValue(globaldevicedata.delaytemp);
            }
        }

        /// <summary>
        /// Pulls a number from the start of the temperature text. It keeps digits, '.', '-' and ','
        /// (turned into '.'), skips spaces and stops at the first other character. Examples: "21
        /// °C" gives 21, "-3,5 °C" gives -3.5, and text with no digits fails. The input string is
        /// not changed.
        /// </summary>
        private bool GetTempFromString(ref string s, out float fval)
        {
            bool res;

            fval = 0;
            string ss = "";

            foreach (char cc in s)
            {
                char c = cc;

                if ((c >= '0' && c <= '9') || c == '.' || c == ',' || c == '-')
                {
                    if (c == ',')
                        ss = ss + '.';
                    else
                        ss = ss + c;
                }
                else if (c != ' ')
                {
                    break;
                }
            }
            // Parsing uses the invariant culture, so the '.' produced above is always read as the
            // decimal point.
            res = Single.TryParse(ss, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out fval);
            return res;
        }

        /// <summary>
        /// Steps the temperature down by one unit of the displayed scale. The result goes to °C
        /// when °F is shown, is clamped to −20..60 °C, then stored and sent. Text that does not
        /// parse restores the stored value.
        /// </summary>
        private void tempvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            string s = tempvalue.Text;
            float fval;

            if (GetTempFromString(ref s, out fval) == true)
            {
                // The step happens before unit conversion, so a step in °F is one Fahrenheit
                // degree (about 0.56 °C).
                fval--;


                if (tempunit.SelectedIndex == 1)
                {
                    fval = (fval - 32) * (5f / 9f);
                }

                if (fval < -20)
                {
                    fval = -20;
                }
                else if (fval >= 60)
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

        /// <summary>
        /// Steps the temperature up the same way. Example in °F: "68 °F" parses to 68, becomes 69,
        /// and (69 − 32) × 5/9 ≈ 20.56 °C is stored and sent.
        /// </summary>
        private void tempvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            string s = tempvalue.Text;
            float fval;

            if (GetTempFromString(ref s, out fval) == true)
            {
                fval ++;

                if (tempunit.SelectedIndex == 1)
                {
                    fval = (fval - 32) * (5f / 9f);
                }

                if (fval < -20)
                {
                    fval = -20;
                }
                else if (fval >= 60)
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


        /// <summary>
        /// Takes a typed temperature in the displayed unit, converts it to °C, clamps it to −20..60
        /// and stores and sends it. Example: "150" in °F gives about 65.6 °C, clamped to 60. Text
        /// that does not parse restores the stored value.
        /// </summary>
        private void tempvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            string s = tempvalue.Text;
            float fval;

            if (GetTempFromString(ref s, out fval) == true)
            {
                if (tempunit.SelectedIndex == 1)
                {
                    fval = (fval - 32) * (5f / 9f);
                }

                if (fval < -20)
                {
                    fval = -20;
                }
                else if (fval >= 60)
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

        /// <summary>
        /// Discards the edit by redrawing the stored temperature.
        /// </summary>
        private void tempvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            SetTempValue(globaldevicedata.delaytemp);
        }

       
    }
}
