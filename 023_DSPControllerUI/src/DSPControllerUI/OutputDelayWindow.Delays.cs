/*
 * Edits the output delays of up to eight channels and shows each one as a speaker image placed
 * across a canvas. The position is in proportion to the delay over a 0–20 ms span. Changes come
 * from the shared DelayControl's parameter event, from dragging a speaker, and from the unit and
 * temperature selectors. Each change is written into globaldevicedata.outputdelay, sent to the
 * device through the native command when hdev is nonzero, and then the speaker position and the
 * Bode plot are redrawn. Temperature is stored in Celsius in globaldevicedata.delaytemp and feeds
 * every unit conversion. enable_events stops the selector handlers from reacting while
 * SetDelayOptions sets the selectors itself.
 */
using System;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Controls;
using System.Windows.Media.Effects;
using System.Runtime.InteropServices;
using System.Windows.Input;
using QuasaRel;
using System.Windows.Threading;
using SolreNor;

namespace DSPControllerUI
{
    public partial class OutputDelayWindow : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Shared device state read and written by nearly every handler. It must be assigned before
        /// Loaded fires, because UserControl_Loaded and the Channel setter index into its arrays
        /// straight away.
        /// </summary>
        public DEVICE globaldevicedata;

        /// <summary>
        /// Sends one channel's delay struct to the native device by reference. Callers pass the
        /// channel as c and 0 as idx.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI")]
        private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref DSP.MDELAY ptr);

        /// <summary>
        /// Sends a single float setting. WriteDelayTemp treats a return value of 1 as success.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI")]
        private static extern int fnFloatCommand(long h, CMD cmd, int c, int idx, float val);

        public static RoutedCommand CopyDelayCommand = new RoutedCommand("CopyDelayCommand", typeof(LineArrayEQWindow));
        public static RoutedCommand PasteDelayCommand = new RoutedCommand("PasteDelayCommand", typeof(LineArrayEQWindow));
        /// <summary>
        /// The delay in milliseconds that maps to the full usable width of the diagram.
        /// UpdateSpeakerPosition divides milliseconds by it, and MouseMove divides it by 1000 to
        /// pass seconds to DelayInUnit.
        /// </summary>
        const float fDelayMax = 20f;
        /// <summary>
        /// Drag state. chan is the hovered or dragged speaker index, with -1 meaning none. X and
        /// value hold the pointer position and the delay captured when a drag starts.
        /// </summary>
        private DragOperation drag = new DragOperation();

        private int fingerprint;
        /// <summary>
        /// Remembers the temperature-unit combo index so SetDelayOptions can restore it.
        /// SetTempValue treats index 0 as Celsius and any other index as Fahrenheit.
        /// </summary>
        private int tu;
        /// <summary>
        /// Backing field for Channel. It indexes the eight-element arrays, so it must stay within
        /// 0–7.
        /// </summary>
        private int channel;
        /// <summary>
        /// One DelayControl serves every channel. The Channel setter retargets it by changing its
        /// Tag and caption.
        /// </summary>
        private DelayControl[] delaycontrols = new DelayControl[1];
        /// <summary>
        /// speaker, label, row and uri are parallel arrays indexed by channel number, filled in the
        /// constructor in the same color order.
        /// </summary>
        private Image[] speaker = new Image[8];
        private Label[] label = new Label[8];
        private RowDefinition[] row = new RowDefinition[8];
        private string[] uri = new string[8];
        /// <summary>
        /// Shown in place of uri[c] while channel c is bypassed.
        /// </summary>
        private string bypassimageuri = string.Format("pack://application:,,,/DSPControllerUI;component/images/speakergray.png");
        public RadioButton[] outp = new RadioButton[8];

        public Bodeplot bodeplot;
        /// <summary>
        /// Starts false so the selector handlers ignore changes until SetDelayOptions has applied
        /// the stored selections.
        /// </summary>
        private bool enable_events = false;

        public OutputDelayWindow()
        {
            InitializeComponent();

            // -1 marks that no speaker is hovered or being dragged.
            drag.tag = -1;
            drag.chan = -1;
            delaycontrols[0] = delay1;

            // Maps the named XAML elements to channel indexes. This order must match uri, the
            // label styles in Channel and the colors in the hover handler.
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

            // Axis from 0 to 20 in steps of 5, matching fDelayMax.
            XAxis.Step = 5;
            XAxis.Stop = 20;

            // The text of these entries, not their index, is what selectEntry and
            // convertEntryToDelayUnit match. Any rename must be made in all three places.
            delayunit.Items.Add("ms");
            delayunit.Items.Add("ft");
            delayunit.Items.Add("in");
            delayunit.Items.Add("m");
            delayunit.Items.Add("cm");
            delayunit.Items.Add("us");
            delayunit.Items.Add("s");

        }

        /// <summary>
        /// Fits the view to globaldevicedata.nrofchannels, which must be at most 8 because it
        /// indexes the eight-element arrays. Example: with 4 channels, rows 4–7 are hidden and
        /// removed, speaker tops are 5, 62.5, 120 and 177.5, and each height is (grid.Height − 40)
        /// / 5.
        /// </summary>
        public void setNrOfChannels()
        {
            if( globaldevicedata.tgx)
            {
                for (int c = 0; c < globaldevicedata.nrofchannels; c++)
                {
                    Label l = label[c];
                    RadioButton b = outp[c];

                    string s = globaldevicedata.tgxchannellabel[c].ToUpper();

                    l.Content = b.Content = s;
                }

                // The caption follows the currently selected channel, so it picks up the device
                // label as well.
                delaycontrols[0].Caption = globaldevicedata.tgxchannellabel[channel].ToUpper();
            }

            // Starts at the channel count, so nothing is hidden when there are 8 channels.
            for (int c = globaldevicedata.nrofchannels; c < 8; c++)
            {
                Label l=label[c];
                Image s = speaker[c];
                RadioButton b = outp[c];

                // The chained assignment hides the label and keeps the value so the image and
                // radio button get the same visibility.
                Visibility v = l.Visibility = Visibility.Hidden;
                s.Visibility = v;
                b.Visibility = v;

                labelgrid.RowDefinitions.Remove(row[c]);
            }

            grid.NY = globaldevicedata.nrofchannels;

            for (int c = 0; c < globaldevicedata.nrofchannels; c++)
            {
                speaker[c].Height = (grid.Height - 40) / (globaldevicedata.nrofchannels + 1);
                speaker[c].SetValue(Canvas.TopProperty, (double)(5 + c * (230 / (double)globaldevicedata.nrofchannels)));
            }
        }

        /// <summary>
        /// Applies channel 0's green style first, then restores the unit selections and loads the
        /// current channel into the control and its speaker.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            delaycontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle");
            SetDelayOptions();
            SetDelay(Channel);
        }

        /// <summary>
        /// Selects the combo entry for a unit, or clears the selection for an unknown unit. When
        /// enable_events is true and the selection actually changes, this runs
        /// delayunit_SelectionChanged.
        /// </summary>
        private void selectEntry(DSP.DELAYUNIT ival)
        {
            switch (ival)
            {
                case DSP.DELAYUNIT.MS: delayunit.SelectedValue = "ms"; break;
                case DSP.DELAYUNIT.FEET: delayunit.SelectedValue = "ft"; break;
                case DSP.DELAYUNIT.INCH: delayunit.SelectedValue = "in"; break;
                case DSP.DELAYUNIT.MTR: delayunit.SelectedValue = "m"; break;
                case DSP.DELAYUNIT.CM: delayunit.SelectedValue = "cm"; break;
                case DSP.DELAYUNIT.US: delayunit.SelectedValue = "us"; break;
                case DSP.DELAYUNIT.SEC: delayunit.SelectedValue = "s"; break;
                default: delayunit.SelectedIndex = -1; break;
            }
        }

        /// <summary>
        /// Returns false and leaves unit untouched when the selected text matches no entry. Callers
        /// preset MS and ignore the result, so MS is the fallback.
        /// </summary>
        private bool convertEntryToDelayUnit(ref DSP.DELAYUNIT unit)
        {
            string s = delayunit.SelectedItem.ToString();

            switch (s)
            {
                case "ms": unit = DSP.DELAYUNIT.MS; break;
                case "ft": unit = DSP.DELAYUNIT.FEET; break;
                case "in": unit = DSP.DELAYUNIT.INCH; break;
                case "m": unit = DSP.DELAYUNIT.MTR; break;
                case "cm": unit = DSP.DELAYUNIT.CM; break;
                case "us": unit = DSP.DELAYUNIT.US; break;
                case "s": unit = DSP.DELAYUNIT.SEC; break;
                default: return false;
            }
            return true;
        }

        /// <summary>
        /// Takes the displayed unit from channel 0, because UpdateDelayValues gives every channel
        /// the same unit.
        /// </summary>
        public void SetDelayOptions()
        {
            enable_events = false;
            tempunit.SelectedIndex = tu;

            selectEntry(globaldevicedata.outputdelay[0].unit);
            enable_events = true;
        }

        private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
        {
        }

        /// <summary>
        /// Refreshes the temperature text and the controls each time the view becomes visible,
        /// since the stored values may have changed while it was hidden.
        /// </summary>
        private void diagram_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue)
            {
                SetTempValue(globaldevicedata.delaytemp);
                SetAllDelayControls();
            }
        }

        /// <summary>
        /// Puts a white glow around the speaker in drag.chan, which must hold a valid index when
        /// this is called.
        /// </summary>
        private void AddEffect()
        {
            DropShadowEffect e = new DropShadowEffect();
            e.Color = System.Windows.Media.Colors.White;
            e.ShadowDepth = 0;
            e.BlurRadius = 6;
            speaker[drag.chan].Effect = e;
        }

        private void RemoveEffect()
        {
            speaker[drag.chan].Effect = null;
        }

        /// <summary>
        /// Each speaker Image carries its channel index in Tag. Entering a speaker selects that
        /// channel and arms it for dragging. Leaving clears the state only when no drag holds the
        /// mouse capture; a drag keeps drag.chan until MouseButtonUp.
        /// </summary>
        private void diagram_IsMouseDirectlyOverChanged(object sender,
                                                 DependencyPropertyChangedEventArgs e)
        {
            Image im = sender as Image;

            int tag = int.Parse(im.Tag.ToString());

            // Effects are applied only on the Windows NT platform with a major version of 6 or
            // higher.
            bool yes = (System.Environment.OSVersion.Platform == PlatformID.Win32NT && System.Environment.OSVersion.Version.Major >= 6) ? true : false;

            if ((bool)e.NewValue)
            {
                Channel = tag;
                SetDelay(Channel);

                /* Hand icon must be set for every individual image that supports mouse drag */
                speaker[tag].Cursor = Cursors.Hand;

                delaycontrols[0].channellabel.Foreground = new SolidColorBrush(Colors.Black);

                Color c;
                switch (tag)
                {
                    case 0: c = Color.FromRgb(3, 254, 3); break;
                    case 1: c = Color.FromRgb(254, 254, 3); break;
                    case 2: c = Color.FromRgb(254, 3, 3); break;
                    case 3: c = Color.FromRgb(3, 3, 254); break;
                    case 4: c = Color.FromRgb(3, 254, 254); break;
                    case 5: c = Color.FromRgb(254, 3, 254); break;
                    case 6: c = Color.FromRgb(244, 255, 244); break;
                    case 7: c = Color.FromRgb(128, 128, 128); break;
                    default: c = Color.FromRgb(255, 255, 255); break;
                }

                SolidColorBrush brush = new SolidColorBrush(c);
                // drag.chan records the hovered speaker. MouseMove uses it to decide which
                // output a drag changes.
                drag.chan = tag;

                if (yes) AddEffect();
            }
            else
            {
                if (diagram.IsMouseCaptured == false)
                {
                    delaycontrols[0].channellabel.Foreground = new SolidColorBrush(Colors.White);

                    if (yes)
                    {
                        // Clears whichever effect is present: a legacy BitmapEffect if one is set,
                        // otherwise the Effect added by AddEffect.
                        if (speaker[drag.chan].BitmapEffect == null) RemoveEffect();
                        else speaker[drag.chan].BitmapEffect = null;
                    }
                    drag.chan = -1;
                }
            }
        }

        /// <summary>
        /// Works in two phases. Without capture, a left press over a hovered speaker records the
        /// start point and captures the mouse. With capture, each move sets delay = start value +
        /// dx × fMaxDelay / (diagram width − speaker width), clamped to the range 0 to fMaxDelay.
        /// Example: with a width of 500, a speaker 50 wide and fMaxDelay of 20, moving 45 px adds
        /// 2.
        /// </summary>
        private void diagram_MouseMove(object sender, MouseEventArgs e)
        {
            Canvas c = sender as Canvas;
            Point p = e.GetPosition(c);

            // Ignores pointer positions at or beyond the diagram's right edge.
            if (p.X >= diagram.Width) return;

            if (diagram.IsMouseCaptured == true)
            {
                if (e.LeftButton == MouseButtonState.Pressed)
                {
                    double dx = p.X - drag.X;

                    if (dx != 0)
                    {
                        // The 20 ms limit is expressed in the dragged channel's own unit at the
                        // current temperature, so the clamp and the scale match the stored value.
                        float fMaxDelay = DSP.Delay.DelayInUnit(fDelayMax / (1000.0f), globaldevicedata.outputdelay[drag.chan].unit , globaldevicedata.delaytemp );

                        double wdiag = diagram.Width;
                        // Uses speaker[0]'s width for every channel, just as UpdateSpeakerPosition
                        // does, so dragging and placement use the same scale.
                        double wspeaker = speaker[0].Source.Width;

                        // Computed from the value at drag start plus the total offset, not by
                        // adding up small steps, so rounding does not build up during a long drag.
                        float fDelayValue = (float)(drag.value + dx * fMaxDelay / (wdiag - wspeaker));

                        if (fDelayValue < 0) fDelayValue = 0;
                        else if (fDelayValue > fMaxDelay) fDelayValue = fMaxDelay;

                        globaldevicedata.outputdelay[drag.chan].delayvalue = fDelayValue;

                        // An hdev of 0 means no device is attached. The local value and the view
                        // still update.
                        if (globaldevicedata.hdev != 0)
                        {
                            fnPtrCommand(globaldevicedata.hdev, CMD.OUTPUTDELAY, drag.chan ,0,ref globaldevicedata.outputdelay[drag.chan]);
                        }

                        // The shared control is refreshed only when it is showing the dragged
                        // channel.
                        if (drag.chan == Channel)
                        {
                            delaycontrols[0].SetDelay(globaldevicedata.outputdelay[drag.chan].delayvalue);
                            delaycontrols[0].SetBypass(globaldevicedata.outputdelay[drag.chan].bypass);
                        }

                        UpdateSpeakerPosition(drag.chan);
                        bodeplot.CalculateFilter00(DATATYPE.OUTPUTDELAY, drag.chan);
                    }
                }
            }
            else
            {
                if (drag.chan > -1)
                {
                    if (e.LeftButton == MouseButtonState.Pressed)
                    {
                        /* Hand icon must also be set for diagram */
                        diagram.Cursor = Cursors.Hand;

                        drag.X = p.X;
                        drag.value = globaldevicedata.outputdelay[drag.chan].delayvalue;

                        diagram.CaptureMouse();
                    }
                }
            }
        }

        /// <summary>
        /// The inverse of the drag mapping. Left = milliseconds / 20 × (diagram width − speaker
        /// width). Example: 10 ms with widths 500 and 50 gives 225.
        /// </summary>
        private void UpdateSpeakerPosition(int c)
        {
            if (globaldevicedata == null) return;

            float m = DSP.Delay.DelayInMS(globaldevicedata.outputdelay[c].delayvalue , globaldevicedata.outputdelay[c].unit , globaldevicedata.delaytemp );

            double wdiag = diagram.Width;
            double wspeaker = speaker[0].Source.Width;

            Canvas.SetLeft(speaker[c], m / fDelayMax * (wdiag - wspeaker));
        }

        /// <summary>
        /// Ends a drag. It releases the capture, restores the cursor, removes the glow and snaps
        /// the speaker to its stored delay. drag.chan is kept while the pointer is still over that
        /// speaker, so a new press can start another drag right away.
        /// </summary>
        private void MouseButtonUp()
        {
            if (diagram.IsMouseCaptured == true)
            {
                diagram.ReleaseMouseCapture();
                /* After releasing the mouse capture, set back to normal cursor */
                diagram.Cursor = Cursors.Arrow;

                bool yes = (System.Environment.OSVersion.Platform == PlatformID.Win32NT && System.Environment.OSVersion.Version.Major >= 6) ? true : false;

                if (yes)
                {
                    if (speaker[drag.chan].BitmapEffect == null) RemoveEffect();
                    else speaker[drag.chan].BitmapEffect = null;
                }
                delaycontrols[0].channellabel.Foreground = new SolidColorBrush(Colors.White);

                speaker[drag.chan].Cursor = Cursors.Hand;
                UpdateSpeakerPosition(drag.chan);
                if (!speaker[drag.chan].IsMouseOver)
                    drag.chan = -1;
            }
        }

        private void diagram_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            MouseButtonUp();
        }

        /// <summary>
        /// The sending control's Tag holds its channel, as set by the Channel setter. The bitmap is
        /// reloaded only when bypass actually toggles. The whole struct is then replaced, sent to
        /// the device, and echoed back into the control.
        /// </summary>
        private void delay_Parameter(object sender, RoutedEventArgs e)
        {
            DelayParameterEventArgs d = e as DelayParameterEventArgs;
            DelayControl con = sender as DelayControl;

            int c = int.Parse(con.Tag.ToString());

            if (globaldevicedata.outputdelay[c].bypass != d.delay.bypass)
            {
                string s;
                s = d.delay.bypass ? bypassimageuri : uri[c];

                speaker[c].Source = new BitmapImage(new Uri(s));
            }

            globaldevicedata.outputdelay[c] = d.delay;

            if (globaldevicedata.hdev != 0)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.OUTPUTDELAY, c,0,ref globaldevicedata.outputdelay[c]);
            }

            delaycontrols[0].SetDelay(globaldevicedata.outputdelay[c].delayvalue);
            delaycontrols[0].SetBypass(globaldevicedata.outputdelay[c].bypass);

            UpdateSpeakerPosition(c);
            bodeplot.CalculateFilter00(DATATYPE.OUTPUTDELAY, c);
        }

        /// <summary>
        /// Always stores Celsius and converts only for display, rounded to whole degrees. Example:
        /// 20 °C shows as "68 °F". The temperature handlers parse this text back.
        /// </summary>
        public void SetTempValue(float f)
        {
            globaldevicedata.delaytemp = f;

            if (tempunit.SelectedIndex == 0) tempvalue.Text = string.Format("{0} °C", Math.Round(globaldevicedata.delaytemp, 0));
            else tempvalue.Text = string.Format("{0} °F", Math.Round(globaldevicedata.delaytemp * 1.8 + 32.0, 0));
        }

        /// <summary>
        /// Loads the shared control only when c is the selected channel. The image and position are
        /// updated for any channel.
        /// </summary>
        public void SetDelay(int c)
        {
            if (c == channel)
                delaycontrols[0].SetParameter(ref globaldevicedata.outputdelay[c]);

            string s;
            s = globaldevicedata.outputdelay[c].bypass ? bypassimageuri : uri[c];

            speaker[c].Source = new BitmapImage(new Uri(s));

            UpdateSpeakerPosition(c);
        }

        private void SetAllDelayControls()
        {
            selectEntry(globaldevicedata.outputdelay[0].unit);
            delaycontrols[0].SetParameter(ref globaldevicedata.outputdelay[channel]);
        }

        /// <summary>
        /// Converts each channel to milliseconds using its old unit at oldtemp, then into the
        /// selected unit at the current temperature. All eight entries are converted, whatever the
        /// channel count.
        /// </summary>
        private void UpdateDelayValues(float oldtemp)
        {
            DSP.DELAYUNIT newunit = DSP.DELAYUNIT.MS;
            convertEntryToDelayUnit(ref newunit);

            for (int c = 0; c < 8; c++)
            {
                float m = DSP.Delay.DelayInMS(globaldevicedata.outputdelay[c].delayvalue , globaldevicedata.outputdelay[c].unit ,oldtemp);
                globaldevicedata.outputdelay[c].unit = newunit;
                globaldevicedata.outputdelay[c].delayvalue = DSP.Delay.DelayInUnit(m / 1000.0f, newunit, globaldevicedata.delaytemp);
            }
        }

        /// <summary>
        /// Sends each of the eight delay entries to the device.
        /// </summary>
        private void WriteAllDelays()
        {
            for (int c = 0; c < 8; c++)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.OUTPUTDELAY, c,0,ref globaldevicedata.outputdelay[c]);
            }
        }

        /// <summary>
        /// The display and controls are refreshed only when the device reports success with a
        /// return of 1.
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
        /// Setting a channel checks its radio button, sets the caption from the TGX or IPX label
        /// list, retags the shared control so delay_Parameter writes to the right channel, applies
        /// the matching color style and reloads the control.
        /// </summary>
        public int Channel
        {
            get { return (channel); }
            set
            {
                channel = value;

                outp[channel].IsChecked = true;
                delaycontrols[0].Caption = globaldevicedata.tgx ? globaldevicedata.tgxchannellabel[channel].ToUpper() : 
                                                                         globaldevicedata.ipxchannellabel[channel].ToUpper();

                delaycontrols[0].Tag = channel;

                switch (channel)
                {
                    case 0: delaycontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle"); break;
                    case 1: delaycontrols[0].channellabel.Style = (Style)FindResource("OrangeLabelStyle"); break;
                    case 2: delaycontrols[0].channellabel.Style = (Style)FindResource("RedLabelStyle"); break;
                    case 3: delaycontrols[0].channellabel.Style = (Style)FindResource("YellowLabelStyle"); break;
                    case 4: delaycontrols[0].channellabel.Style = (Style)FindResource("LightBlueLabelStyle"); break;
                    case 5: delaycontrols[0].channellabel.Style = (Style)FindResource("MagentaLabelStyle"); break;
                    case 6: delaycontrols[0].channellabel.Style = (Style)FindResource("WhiteLabelStyle"); break;
                    case 7: delaycontrols[0].channellabel.Style = (Style)FindResource("GrayLabelStyle"); break;
                }
                SetAllDelayControls();
            }
        }

        /// <summary>
        /// Each radio button's Tag holds its channel index.
        /// </summary>
        private void channel_Click(object sender, RoutedEventArgs e)
        {
            RadioButton b = sender as RadioButton;
            int index = int.Parse(b.Tag.ToString());

            Channel = index;
            SetDelay(index);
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
            // Paste is offered only when the clipboard holds data in the "DELAY" format.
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
        /// The conversion must run first, while outputdelay still holds the old units. Only then
        /// are the controls refreshed, the delays sent and the axis unit set.
        /// </summary>
        private void delayunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events == true)
            {
                UpdateDelayValues(globaldevicedata.delaytemp);
                SetAllDelayControls();
                WriteAllDelays();

                DSP.DELAYUNIT unit = DSP.DELAYUNIT.MS;
                convertEntryToDelayUnit(ref unit);
                XAxis.SetDelayUnit = unit;
            }
        }

        /// <summary>
        /// Changes only the display. The stored temperature stays in Celsius.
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
        /// Keeps digits, '.', ',' and '-', turns ',' into '.', skips spaces and stops at the first
        /// other character, such as '°'. Examples: "68 °F" gives "68", and "-3,5 °C" gives "-3.5".
        /// Invariant culture makes '.' the decimal point, and empty text fails to parse.
        /// </summary>
        private bool GetTempFromString(ref string s, out float fval)
        {
            fval = 0;

            string st = "";

            foreach (char c in s)
            {
                if ((c >= '0' && c <= '9') || c == '.' || c == ',' || c == '-')
                {
                    if (c == ',') st += '.';
                    else st += c;
                }
                else if (c != ' ') break;
            }

            return float.TryParse(st, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out fval);
        }

        /// <summary>
        /// The step is taken in the displayed unit before conversion to Celsius, so in Fahrenheit
        /// it moves by 1 °F. Example: "68 °F" becomes 67, which is about 19.44 °C. The result is
        /// clamped to −20…60 °C. If the text cannot be parsed, the display is rebuilt from the
        /// stored value.
        /// </summary>
        private void tempvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            float newtemp;

            string s = tempvalue.Text;

            if (GetTempFromString(ref s, out newtemp))
            {
                newtemp -= 1;
                if (tempunit.SelectedIndex == 1) newtemp = (newtemp - 32) * (5.0f / 9.0f);

                if (newtemp < -20) newtemp = -20;
                else if (newtemp > 60) newtemp = 60;

                float oldtemp = globaldevicedata.delaytemp;

                SetTempValue(newtemp);
                WriteDelayTemp();
            }
            else SetTempValue(globaldevicedata.delaytemp);
        }

        /// <summary>
        /// Same as ValueDown but one degree up. Example: "60 °C" becomes 61, which is clamped back
        /// to 60.
        /// </summary>
        private void tempvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            float newtemp;

            string s = tempvalue.Text;

            if (GetTempFromString(ref s, out newtemp))
            {
                newtemp += 1;
                if (tempunit.SelectedIndex == 1) newtemp = (newtemp - 32) * (5.0f / 9.0f);

                if (newtemp < -20) newtemp = -20;
                else if (newtemp > 60) newtemp = 60;

                float oldtemp = globaldevicedata.delaytemp;

                SetTempValue(newtemp);
                WriteDelayTemp();
            }
            else SetTempValue(globaldevicedata.delaytemp);
        }

        /// <summary>
        /// Takes the typed value without a step, converts it to Celsius if needed and clamps it to
        /// −20…60 °C.
        /// </summary>
        private void tempvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            float newtemp;

            string s = tempvalue.Text;

            if (GetTempFromString(ref s, out newtemp))
            {
                if (tempunit.SelectedIndex == 1) newtemp = (newtemp - 32) * (5.0f / 9.0f);
                if (newtemp < -20) newtemp = -20;
                else if (newtemp > 60) newtemp = 60;

                float oldtemp = globaldevicedata.delaytemp;

                SetTempValue(newtemp);
                WriteDelayTemp();
            }
            else SetTempValue(globaldevicedata.delaytemp);
        }

        /// <summary>
        /// Restores the text from the stored temperature.
        /// </summary>
        private void tempvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            SetTempValue(globaldevicedata.delaytemp);
        }

    }
}
