/*
 * Drives a line-array delay view in which each output channel (up to eight) appears as a speaker
 * image whose horizontal position on a canvas shows that channel's delay, and dragging the image
 * changes the delay. A shared DEVICE object holds the per-channel delay, trim, polarity and the
 * air temperature, and edits made here are written into it and then sent to the hardware through
 * native command calls. One ArrayDelayControl edits whichever channel is selected: the Channel
 * property retargets it, and its Parameter event writes delay, polarity and trim back. Changing
 * the delay unit converts all eight channels to the new unit, and temperature edits are clamped to
 * -20..60 °C and sent to the device. globaldevicedata and bodeplot must be assigned before the
 * control loads or any handler runs.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Input;
using System.Runtime.InteropServices;
using SolreNor;

namespace DSPControllerUI
{
    public partial class LineArrayDelayWindow : UserControl
    {
        /// <summary>
        /// Shared device state that every method reads and writes. The delay, trim and polarity
        /// arrays are indexed by channel 0..7, and hdev is the handle passed to the native calls.
        /// </summary>
        public DEVICE globaldevicedata = null;

        /// <summary>
        /// Delay in ms that fills the full drawable width of the diagram. UpdateSpeakerPosition
        /// divides by it, and the constructor sets the X axis to the same 0..500 range.
        /// </summary>
        float fDelayMax = 500.0f; // maximum delay in ms

        int fingerprint;
        /// <summary>
        /// Selected index of the temperature-unit combo box, where 0 is °C and 1 is °F.
        /// SetDelayOptions restores the combo box from it.
        /// </summary>
        int tu;
        int channel;
        public Bodeplot bodeplot = null;
        /// <summary>
        /// Kept false while SetDelayOptions fills the combo boxes, so that filling them in code
        /// does not run the unit conversion and device writes in the SelectionChanged handlers.
        /// </summary>
        bool enable_events = false;

        public static RoutedCommand CopyDelayCommand = new RoutedCommand("CopyDelayCommand", typeof(LineArrayEQWindow));
        public static RoutedCommand PasteDelayCommand = new RoutedCommand("PasteDelayCommand", typeof(LineArrayEQWindow));

        /// <summary>
        /// Native entry points take a device handle, a command, a channel, an index and a value.
        /// WriteDelayTemp treats a return of 1 as success.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI", EntryPoint = "fnPtrCommand")]
        static extern Int32 fnPtrCommand(Int64 h, CMD cmd, Int32 c, Int32 idx, ref DSP.MDELAY ptr);

        [DllImport("TGXRemoteAmpsUI", EntryPoint = "fnFloatCommand")]
        static extern Int32 fnFloatCommand(Int64 h, CMD cmd, Int32 c, Int32 idx, float val);

        [DllImport("TGXRemoteAmpsUI", EntryPoint = "fnIntCommand")]
        static extern Int32 fnIntCommand(Int64 h, CMD cmd, Int32 c, Int32 idx, Int32 val);

        /// <summary>
        /// Holds the speaker being hovered or dragged (chan), the pointer X where the drag started,
        /// and the delay value at that moment. A chan of -1 means no speaker is active.
        /// </summary>
        DragOperation drag = new DragOperation();

        /// <summary>
        /// A single delay editor that shows whichever channel is selected. Its Tag holds that
        /// channel number for delay_Parameter.
        /// </summary>
        ArrayDelayControl[] delaycontrols = new ArrayDelayControl[1];
        Image[] speaker = new Image[8];
        Label[] label = new Label[8];
        RowDefinition[] row = new RowDefinition[8];
        String[] uri = new String[8];
        /// <summary>
        /// Gray image shown in place of a channel's colored speaker while that channel's delay is
        /// bypassed.
        /// </summary>
        String bypassimageuri = String.Format(@"pack://application:,,,/DSPControllerUI;component/images/speakergray.png");

        public RadioButton[] outp = new RadioButton[8];

        public LineArrayDelayWindow()
        {
            InitializeComponent();

            // Start with no active speaker. The mouse handlers test drag.chan > -1 before starting
            // a drag.
            drag.tag = -1;
            drag.chan = -1;

            // The arrays below map channel index n to that channel's XAML elements, so speaker[n],
            // uri[n], outp[n], label[n] and row[n] must stay in the same order.
            delaycontrols[0] = delay1;

            speaker[0] = SpeakerGreen;
            speaker[1] = SpeakerOrange;
            speaker[2] = SpeakerRed;
            speaker[3] = SpeakerYellow;
            speaker[4] = SpeakerLightBlue;
            speaker[5] = SpeakerMagenta;
            speaker[6] = SpeakerWhite;
            speaker[7] = SpeakerGray;

            uri[0] = String.Format(@"pack://application:,,,/SolreNor;component/images/speakergreen.png");
            uri[1] = String.Format(@"pack://application:,,,/SolreNor;component/images/speakerorange.png");
            uri[2] = String.Format(@"pack://application:,,,/SolreNor;component/images/speakerred.png");
            uri[3] = String.Format(@"pack://application:,,,/SolreNor;component/images/speakeryellow.png");
            uri[4] = String.Format(@"pack://application:,,,/SolreNor;component/images/speakerlightblue.png");
            uri[5] = String.Format(@"pack://application:,,,/SolreNor;component/images/speakermagenta.png");
            uri[6] = String.Format(@"pack://application:,,,/SolreNor;component/images/speakerwhite.png");
            uri[7] = String.Format(@"pack://application:,,,/SolreNor;component/images/speakergray.png");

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


            // The axis covers 0..500 in steps of 100, matching fDelayMax, so a speaker's position
            // lines up with the scale.
            XAxis.Step = 100;
            XAxis.Stop = 500;

            // The order and spelling of these strings must match both selectEntry and
            // convertEntryToDelayUnit, which map between them and DSP.DELAYUNIT.
            delayunit.Items.Add("ms");
            delayunit.Items.Add("ft");
            delayunit.Items.Add("in");
            delayunit.Items.Add("m");
            delayunit.Items.Add("cm");
            delayunit.Items.Add("us");
            delayunit.Items.Add("s");
        }


        /// <summary>
        /// Adjusts the layout to globaldevicedata.nrofchannels. It needs labels and an assigned
        /// channel first, because it reads tgxchannellabel[channel].
        /// </summary>
        public void setNrOfChannels()
        {
            // Only tgx devices get their labels renamed here. Other devices keep the XAML labels
            // until the Channel setter sets the caption.
            if (globaldevicedata.tgx == true)
            {
                for (int n = 0; n < globaldevicedata.nrofchannels; n++)
                {
                    label[n].Content = outp[n].Content = globaldevicedata.tgxchannellabel[n].ToUpper();
                }
                delaycontrols[0].Caption = globaldevicedata.tgxchannellabel[channel].ToUpper();
            }

            // Channels from nrofchannels to 7 are hidden, and their label rows are removed so the
            // remaining rows share the grid height.
            for (int n = globaldevicedata.nrofchannels; n < 8; n++)
            {
                label[n].Visibility = speaker[n].Visibility = outp[n].Visibility = Visibility.Hidden;
                labelgrid.RowDefinitions.Remove(row[n]);
            }

            grid.NY = globaldevicedata.nrofchannels;

            for (int n = 0; n < globaldevicedata.nrofchannels; n++)
            {
                // The usable height, the grid height minus 40, is split into nrofchannels + 1
                // slots. The tops are spaced 230/nrofchannels apart from 5. For 4 channels and a
                // grid height of 280, each speaker is 48 high and the tops are 5, 62.5, 120 and
                // 177.5.
                speaker[n].Height = ((grid.Height - 40) / (globaldevicedata.nrofchannels + 1));
                speaker[n].SetValue(Canvas.TopProperty, (5 + n * (230.0 / globaldevicedata.nrofchannels)));
            }
        }

        /// <summary>
        /// Runs once the control is in the tree. It sets the default green label style, restores
        /// the combo boxes without firing their handlers, then draws the selected channel.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            delaycontrols[0].channellabel.Style = (Style)this.FindResource("GreenLabelStyle");
            SetDelayOptions();
            SetDelay(Channel);
            UpdateTrim(Channel);
            UpdatePolarity(Channel);
        }

        /// <summary>
        /// Shows a device unit in the unit combo box. Any unit not listed clears the selection
        /// instead of leaving a stale one.
        /// </summary>
        private void selectEntry(DSP.DELAYUNIT ival)
        {
            switch (ival)
            {
                case DSP.DELAYUNIT.MS:
                    delayunit.SelectedValue = "ms";
                    break;
                case DSP.DELAYUNIT.FEET:
                    delayunit.SelectedValue = "ft";
                    break;
                case DSP.DELAYUNIT.INCH:
                    delayunit.SelectedValue = "in";
                    break;
                case DSP.DELAYUNIT.MTR:
                    delayunit.SelectedValue = "m";
                    break;
                case DSP.DELAYUNIT.CM:
                    delayunit.SelectedValue = "cm";
                    break;
                case DSP.DELAYUNIT.US:
                    delayunit.SelectedValue = "us";
                    break;
                case DSP.DELAYUNIT.SEC:
                    delayunit.SelectedValue = "s";
                    break;
                default:
                    delayunit.SelectedIndex = -1;
                    break;

            }
        }

        /// <summary>
        /// Reads the unit combo box into unit and returns false, leaving unit unchanged, when the
        /// text is not one of the seven strings. Callers preset MS, so a failed lookup falls back
        /// to milliseconds.
        /// </summary>
        private bool convertEntryToDelayUnit(ref DSP.DELAYUNIT unit)
        {
            String selection = delayunit.SelectedItem.ToString();

            switch (selection)
            {
                case "ms":
                    unit = DSP.DELAYUNIT.MS;
                    break;
                case "ft":
                    unit = DSP.DELAYUNIT.FEET;
                    break;
                case "in":
                    unit = DSP.DELAYUNIT.INCH;
                    break;
                case "m":
                    unit = DSP.DELAYUNIT.MTR;
                    break;
                case "cm":
                    unit = DSP.DELAYUNIT.CM;
                    break;
                case "us":
                    unit = DSP.DELAYUNIT.US;
                    break;
                case "s":
                    unit = DSP.DELAYUNIT.SEC;
                    break;
                default:
                    return false;
            }
            return true;
        }

        /// <summary>
        /// The single editor shows only the selected channel, so updates for other channels are
        /// ignored here. The same holds in UpdatePolarity.
        /// </summary>
        public void UpdateTrim(int c)
        {
            if (c == Channel)
            {
                delaycontrols[0].SetTrim(globaldevicedata.arraytrim[c]);
            }
        }

        public void UpdatePolarity(int c)
        {
            if (c == Channel)
            {
                delaycontrols[0].SetPol(globaldevicedata.arraypolarity[c]);
            }
        }

        public void SetDelayOptions()
        {
            enable_events = false;

            tempunit.SelectedIndex = tu;
            // The unit is read from channel 0. UpdateDelayValues gives all eight channels the same
            // unit, so one combo box can stand for all of them.
            selectEntry(globaldevicedata.linearraydelay[0].unit);

            enable_events = true;
        }

        private void diagram_SizeChanged(object sender, SizeChangedEventArgs e)
        {

        }

        /// <summary>
        /// Refreshes the temperature text each time the view becomes visible, since the temperature
        /// may have changed elsewhere in the shared device data.
        /// </summary>
        private void diagram_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue == true)
            {
                SetTempValue(globaldevicedata.delaytemp);
            }
        }

        /// <summary>
        /// Adds a white glow with no offset around the hovered speaker. It relies on drag.chan
        /// already being a valid index.
        /// </summary>
        private void AddEffect()
        {
            System.Windows.Media.Effects.DropShadowEffect dropShadowEffect = new System.Windows.Media.Effects.DropShadowEffect();
            dropShadowEffect.Color = Colors.White;
            dropShadowEffect.ShadowDepth = 0;
            dropShadowEffect.BlurRadius = 6;

            speaker[drag.chan].Effect = dropShadowEffect;
        }

        private void RemoveEffect()
        {
            speaker[drag.chan].Effect= null;
        }

        /// <summary>
        /// Handles the pointer entering or leaving a speaker image. The image's Tag is its channel
        /// number.
        /// </summary>
        private void diagram_IsMouseDirectlyOverChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            Image speaker = sender as Image;
            int tag = int.Parse(speaker.Tag.ToString());

            // The glow is added or removed only on Win32NT with a major version of 6 or higher.
            // The leave path and MouseButtonUp repeat the same test so that they only remove what
            // was added.
            bool major_vista_or_7 = (Environment.OSVersion.Platform == PlatformID.Win32NT) && (Environment.OSVersion.Version.Major >= 6) ? true : false;

            if ((bool)e.NewValue == true)
            {
                // over
                Channel = tag;
                // Hovering also selects the channel, so the editor follows the mouse without a
                // click.
                SetDelay(Channel);
                UpdateTrim(Channel);
                UpdatePolarity(Channel);
                this.speaker[tag].Cursor = Cursors.Hand;
                delaycontrols[0].channellabel.Foreground = new SolidColorBrush(Colors.Black);

                Color bColor = new Color();

                switch (tag)
                {
                    case 0: bColor = Color.FromArgb(255, 3, 254, 3); break; // green
                    case 1: bColor = Color.FromArgb(255, 254, 254, 3); break;
                    case 2: bColor = Color.FromArgb(255, 254, 3, 3); break; // red
                    case 3: bColor = Color.FromArgb(255, 3, 3, 254); break;
                    case 4: bColor = Color.FromArgb(255, 3, 254, 254); break;
                    case 5: bColor = Color.FromArgb(255, 254, 3, 254); break; // magenta
                    case 6: bColor = Color.FromArgb(255, 244, 255, 244); break; // white
                    case 7: bColor = Color.FromArgb(255, 128, 128, 128); break; // gray
                    default: bColor = Color.FromArgb(255, 255, 255, 255); break; // white
                }

                // Define the Brush to Paint
                SolidColorBrush bBrush = new SolidColorBrush(bColor);

                // Marks this speaker as the drag candidate. diagram_MouseMove starts a drag only
                // while drag.chan is set.
                drag.chan = tag;

                if (major_vista_or_7)
                {
                    AddEffect();
                }
            }
            else
            {
                // While the diagram holds mouse capture, the pointer can leave the image mid-drag.
                // drag.chan is kept so the drag continues, and MouseButtonUp cleans up later.
                if (diagram.IsMouseCaptured == true)
                {

                }
                else
                {
                    // no over
                    delaycontrols[0].channellabel.Foreground = new SolidColorBrush(Colors.White);

                    if (major_vista_or_7)
                    {
                        // If a BitmapEffect is set, it is cleared. Otherwise the glow added in
                        // AddEffect is removed through Effect.
                        if (this.speaker[drag.chan].BitmapEffect == null)
                        {
                            RemoveEffect();
                        }
                        else
                        {
                            this.speaker[drag.chan].BitmapEffect = null;
                        }
                    }
                    drag.chan = -1;
                }
            }
        }

        /// <summary>
        /// Runs the drag. The first move with the left button down over a hovered speaker records
        /// the anchor and captures the mouse. Later moves turn the horizontal offset into a delay.
        /// </summary>
        private void diagram_MouseMove(object sender, MouseEventArgs e)
        {
            Canvas canvas = sender as Canvas;
            Point p = e.GetPosition(canvas);

            // Points at or past the right edge of the diagram are ignored, so no delay is computed
            // from them.
            if (p.X >= diagram.Width)
                return;

            if (diagram.IsMouseCaptured == true)
            {
                if (e.LeftButton == MouseButtonState.Pressed)
                {
                    // The offset is measured from the anchor taken when the drag began and added
                    // to the value saved then. The delay therefore depends only on the current
                    // pointer position and does not drift across many small moves.
                    double dragLength = p.X - drag.X;

                    // move the Speaker inside your diagram Width

                    if (dragLength != 0)
                    {
                        // Upper limit in the channel's own unit. The first argument uses the same
                        // scale as in UpdateDelayValues, where milliseconds are divided by 1000,
                        // so 0.5 lines up with the 500 ms of fDelayMax.
                        float delayinms = DSP.Delay.DelayInUnit(0.5f, globaldevicedata.linearraydelay[drag.chan].unit, globaldevicedata.delaytemp);

                        double delayspace = diagram.Width;
                        double speakerspace = speaker[0].Source.Width;
                        // Pixels map linearly onto 0..limit across the diagram width minus the
                        // image width. With a width of 600, an image of 100 and a 500 ms limit, 1
                        // px is 1 ms, so dragging 50 px from 20 ms gives 70 ms.
                        float temp = (float)(drag.value + (dragLength * delayinms / (diagram.Width - speaker[0].Source.Width)));

                        // The result is clamped to 0..limit, so dragging beyond either end pins
                        // the speaker there.
                        if (temp > delayinms)
                        {
                            temp = delayinms;
                        }
                        else if (temp < 0)
                        {
                            temp = 0;
                        }
                        globaldevicedata.linearraydelay[drag.chan].delayvalue = temp;

                        // A handle of 0 means there is no device connection. The value is still
                        // stored and drawn, but nothing is sent.
                        if (globaldevicedata.hdev != 0)
                        {
                            fnPtrCommand(globaldevicedata.hdev, CMD.LINEARRAYDELAY, drag.chan, 0, ref globaldevicedata.linearraydelay[drag.chan]);
                        }
                        if (drag.chan == Channel)
                        {
                            delaycontrols[0].SetDelay(globaldevicedata.linearraydelay[drag.chan].delayvalue);
                            delaycontrols[0].SetBypass(globaldevicedata.linearraydelay[drag.chan].bypass);
                        }
                        UpdateSpeakerPosition(drag.chan);
                        // The plot is recalculated for the dragged channel on every move so it
                        // tracks the drag live.
                        bodeplot.CalculateFilter00(DATATYPE.LINEARRAYDELAY, drag.chan);
                    }
                }
            }
            else
            {
                // No capture yet: a press over a hovered speaker starts the drag. The pointer X
                // and the current delay become the anchor, and capture keeps move events coming
                // when the pointer leaves the image.
                if (drag.chan > -1 && e.LeftButton == MouseButtonState.Pressed)
                {
                    diagram.Cursor = Cursors.Hand;
                    drag.X = p.X;
                    drag.value = globaldevicedata.linearraydelay[drag.chan].delayvalue;
                    diagram.CaptureMouse();
                }
            }

        }

        /// <summary>
        /// Places a speaker at the x position for its delay. The stored value is converted to ms
        /// using its unit and the current temperature, then scaled by the same width the drag uses.
        /// Following the example above, 70 ms maps to a left of 70 px.
        /// </summary>
        private void UpdateSpeakerPosition(int c)
        {
            // check if the globaldevicedata exists otherwise exit
            if (globaldevicedata == null)
            {
                return;
            }

            float delaytimeInMS = DSP.Delay.DelayInMS(globaldevicedata.linearraydelay[c].delayvalue,
                globaldevicedata.linearraydelay[c].unit, globaldevicedata.delaytemp);

            double delaySpace = diagram.Width;
            double speakerSpace = speaker[0].Source.Width;

            Canvas.SetLeft(speaker[c], ((delaytimeInMS) / fDelayMax) * (delaySpace - speakerSpace));
        }

        /// <summary>
        /// Ends a drag. It releases capture, removes the glow and redraws the speaker at its final
        /// value.
        /// </summary>
        private void MouseButtonUp()
        {
            if (diagram.IsMouseCaptured == true)
            {
                diagram.ReleaseMouseCapture();
                diagram.Cursor = Cursors.Arrow;

                bool major_vista_or_7 = (Environment.OSVersion.Platform == PlatformID.Win32NT) && (Environment.OSVersion.Version.Major >= 6) ? true : false;

                if (major_vista_or_7)
                {
                    if (speaker[drag.chan].BitmapEffect == null)
                    {
                        RemoveEffect();
                    }
                    else
                    {
                        this.speaker[drag.chan].BitmapEffect = null;
                    }
                }

                delaycontrols[0].channellabel.Foreground = new SolidColorBrush(Colors.White);
                speaker[drag.chan].Cursor = Cursors.Hand;
                UpdateSpeakerPosition(drag.chan);
                // If the pointer is still over the image, drag.chan is kept so a new press can
                // drag again without first leaving and re-entering the image.
                if (!speaker[drag.chan].IsMouseOver)
                    drag.chan = -1;
            }
        }

        private void diagram_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            MouseButtonUp();
        }

        /// <summary>
        /// Writes the shared editor's values back to the channel held in its Tag. The order is
        /// bypass, then delay and unit, then polarity, then trim, and each is sent to the device as
        /// soon as it is stored.
        /// </summary>
        private void delay_Parameter(object sender, RoutedEventArgs e)
        {
            ArrayDelayParameterEventArgs ev = e as ArrayDelayParameterEventArgs;
            ArrayDelayControl delaycontrol = sender as ArrayDelayControl;

            int c = Int32.Parse(delaycontrol.Tag.ToString());

            // The speaker image is reloaded only when bypass actually changes, so a delay-only
            // edit does not rebuild the bitmap.
            if (globaldevicedata.linearraydelay[c].bypass != ev.delay.bypass)
            {
                globaldevicedata.linearraydelay[c].bypass = ev.delay.bypass;

                string imageuri;
                if (ev.delay.bypass == true)
                {
                    imageuri = bypassimageuri;
                }
                else
                {
                    imageuri = uri[c];
                }
                speaker[c].Source = new BitmapImage(new Uri(imageuri));
            }
            globaldevicedata.linearraydelay[c].delayvalue = ev.delay.delayvalue;
            globaldevicedata.linearraydelay[c].unit = ev.delay.unit;

            fnPtrCommand(globaldevicedata.hdev, CMD.LINEARRAYDELAY, c, 0, ref globaldevicedata.linearraydelay[c]);

            // The values are pushed back into the editor after they are stored, so it shows what
            // was sent.
            delaycontrols[0].SetDelay(globaldevicedata.linearraydelay[c].delayvalue);
            delaycontrols[0].SetBypass(globaldevicedata.linearraydelay[c].bypass);

            globaldevicedata.arraypolarity[c] = ev.ploarity;
            fnIntCommand(globaldevicedata.hdev, CMD.ARRAYPOLARITY, c, 0, globaldevicedata.arraypolarity[c]);

            globaldevicedata.arraytrim[c] = ev.trim;
            fnFloatCommand(globaldevicedata.hdev, CMD.ARRAYTRIM, c, 0, globaldevicedata.arraytrim[c]);

            // Repositions the speaker and redraws the plot so both show the new delay.
            UpdateSpeakerPosition(c);
            bodeplot.CalculateFilter00(DATATYPE.LINEARRAYDELAY, c);
        }

        /// <summary>
        /// Stores the temperature in °C and shows it rounded to whole degrees in the selected unit.
        /// For example, 20.56 °C shows as 21 °C or as 69 °F (20.56 × 1.8 + 32).
        /// </summary>
        public void SetTempValue(float f)
        {
            globaldevicedata.delaytemp = f;
            // check actual value on radio button
            if (tempunit.SelectedIndex == 0)
            {
                tempvalue.Text = Math.Round(globaldevicedata.delaytemp, 0) + " °C";
            }
            else
            {
                tempvalue.Text = Math.Round(globaldevicedata.delaytemp * 1.8 + 32.0, 0) + " °F";
            }
        }

        /// <summary>
        /// Refreshes one channel's speaker image and position. The editor is reloaded only when c
        /// is the selected channel.
        /// </summary>
        public void SetDelay(int c)
        {
            if (c == channel)
            {
                delaycontrols[0].SetParameter(ref globaldevicedata.linearraydelay[c]);
            }

            string imageuri;
            if (globaldevicedata.linearraydelay[c].bypass == true)
            {
                imageuri = bypassimageuri;
            }
            else
            {
                imageuri = uri[c];
            }

            speaker[c].Source = new BitmapImage(new Uri(imageuri));

            UpdateSpeakerPosition(c);
        }

        /// <summary>
        /// Reloads the unit combo box from channel 0 and the editor from the selected channel,
        /// using values that are already stored.
        /// </summary>
        private void SetAllDelayControls()
        {
            selectEntry(globaldevicedata.linearraydelay[0].unit);

            delaycontrols[0].SetParameter(ref globaldevicedata.linearraydelay[channel]);
        }

        /// <summary>
        /// Converts all eight channels to the unit now selected in the combo box. Each value is
        /// turned into ms at oldtemp, then back into the new unit at the current delaytemp. The
        /// unit is written into each channel before its value, matching the argument used in that
        /// conversion.
        /// </summary>
        private void UpdateDelayValues(float oldtemp)
        {
            DSP.DELAYUNIT delayunit = DSP.DELAYUNIT.MS;

            convertEntryToDelayUnit(ref delayunit);

            for (int i = 0; i < 8; i++)
            {
                // calculate delay value in ms with old temp
                float delayinms = DSP.Delay.DelayInMS(globaldevicedata.linearraydelay[i].delayvalue,
                    globaldevicedata.linearraydelay[i].unit, oldtemp);

                // set units and calculate new values
                globaldevicedata.linearraydelay[i].unit = delayunit;
                globaldevicedata.linearraydelay[i].delayvalue = DSP.Delay.DelayInUnit((delayinms / 1000.0f),
                    delayunit, globaldevicedata.delaytemp);
            }
        }

        /// <summary>
        /// Sends all eight channel delays, which matches UpdateDelayValues rewriting all eight.
        /// </summary>
        private void WriteAllDelays()
        {
            for (int c = 0; c < 8; c++)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.LINEARRAYDELAY, c, 0, ref globaldevicedata.linearraydelay[c]);
            }
        }

        /// <summary>
        /// Sends the temperature. Only when the device reports success (1) are the temperature text
        /// and the delay editor refreshed.
        /// </summary>
        private void WriteDelayTemp()
        {
            int success = fnFloatCommand(globaldevicedata.hdev, CMD.DELAYTEMP, 0, 0, globaldevicedata.delaytemp);

            if (success == 1)
            {
                SetTempValue(globaldevicedata.delaytemp);
                SetAllDelayControls();
            }
        }

        /// <summary>
        /// Switches the shared editor to another channel. It checks that channel's radio button,
        /// sets the caption from the tgx or ipx label list, stores the channel in the editor's Tag
        /// for delay_Parameter, applies the matching color style, and reloads trim, polarity and
        /// delay. The value must be 0..7, since it indexes the eight-element arrays.
        /// </summary>
        public int Channel
        {
            get { return channel; }
            set
            {
                channel = value;

                outp[channel].IsChecked = true;

                delaycontrols[0].Caption = globaldevicedata.tgx ? globaldevicedata.tgxchannellabel[channel].ToUpper() :
                    globaldevicedata.ipxchannellabel[channel].ToUpper();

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
                    default:
                        break;
                }
                UpdateTrim(Channel);
                UpdatePolarity(Channel);
                SetAllDelayControls();
            }
        }

        /// <summary>
        /// The radio button's Tag is the channel number. SetDelay is called as well because the
        /// setter does not refresh the speaker image or position.
        /// </summary>
        private void channel_Click(object sender, RoutedEventArgs e)
        {
            int c = Int32.Parse((sender as RadioButton).Tag.ToString());

            Channel = c;
            SetDelay(c);
            UpdatePolarity(c);
            UpdateTrim(c);
        }

        // commandbinding for CopyCommand
        public void CopyDelayCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        // commandbinding for CopyCommand
        public void CopyDelayCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        // commandbinding for PasteCommand
        public void PasteDelayCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Paste is offered only while the clipboard holds data in the "DELAY" format.
            e.CanExecute = Clipboard.ContainsData("DELAY");
        }

        // commandbinding for PasteCommand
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
        /// A unit change rewrites every channel into the new unit at the unchanged temperature, so
        /// the physical delay stays the same. It then shows the values, sends all eight to the
        /// device and relabels the X axis in the new unit.
        /// </summary>
        private void delayunit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)
            {
                UpdateDelayValues(globaldevicedata.delaytemp);
                SetAllDelayControls();
                WriteAllDelays();
                DSP.DELAYUNIT delayunit = DSP.DELAYUNIT.MS;

                convertEntryToDelayUnit(ref delayunit);

                XAxis.SetDelayUnit = delayunit;
            }
        }

        /// <summary>
        /// Stores the new temperature-unit index and redraws the text. delaytemp stays in °C, so no
        /// conversion is needed.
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
        /// Pulls a number out of text such as "21 °C". Digits, '.' and '-' are kept, ',' becomes
        /// '.', spaces are skipped, and reading stops at the first other character. So "-3,5 °F"
        /// gives -3.5. Text with no usable number, such as an empty string, makes TryParse return
        /// false.
        /// </summary>
        private bool GetTempFromString(ref String s, out float fval)
        {
            fval = 0.0f;

            String sNew = "";
            foreach (Char c in s)
            {
                if ((c >= '0' && c <= '9') || (c == '.') || (c == ',') || (c == '-'))
                {
                    if (c == ',')
                    {
                        sNew += '.';
                    }
                    else
                    {
                        sNew += c;
                    }
                }
                else if (c == ' ')
                {
                    continue;
                }
                else
                {
                    break;
                }
            }
            return Single.TryParse(sNew,
              System.Globalization.NumberStyles.Float,
              System.Globalization.CultureInfo.InvariantCulture, out fval);
        }

        /// <summary>
        /// Steps the shown temperature down by one in the displayed unit, converts °F to °C with (f
        /// - 32) × 5/9, and clamps to -20..60 °C. From "70 °F" this gives 69 °F, which is about
        /// 20.56 °C. Text that cannot be parsed just redraws the stored value.
        /// </summary>
        private void tempvalue_ValueDown(object sender, RoutedEventArgs e)
        {
            float f;

            String s = tempvalue.Text;
            if (GetTempFromString(ref s, out f))
            {
                f -= 1;
                if (tempunit.SelectedIndex == 1)
                {
                    f = (f - 32) * (0.5555556f);
                }
                if (f < -20)
                {
                    f = -20;
                }
                else if (f > 60)
                {
                    f = 60;
                }
                SetTempValue(f);
                WriteDelayTemp();
            }
            else
            {
                SetTempValue(globaldevicedata.delaytemp);
            }
        }

        /// <summary>
        /// Same as ValueDown but steps up by one. The step happens before the °F conversion, so it
        /// is one degree in whatever unit is shown.
        /// </summary>
        private void tempvalue_ValueUp(object sender, RoutedEventArgs e)
        {
            float f;

            String s = tempvalue.Text;
            if (GetTempFromString(ref s, out f))
            {
                f += 1;
                if (tempunit.SelectedIndex == 1)
                {
                    f = (f - 32) * (0.5555556f);
                }
                if (f < -20)
                {
                    f = -20;
                }
                else if (f > 60)
                {
                    f = 60;
                }
                SetTempValue(f);
                WriteDelayTemp();
            }
            else
            {
                SetTempValue(globaldevicedata.delaytemp);
            }
        }

        /// <summary>
        /// Takes the typed value as it is, in the displayed unit, then converts, clamps and sends
        /// it like the step handlers. Unparsable text puts back the stored value.
        /// </summary>
        private void tempvalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            float f;

            String s = tempvalue.Text;
            if (GetTempFromString(ref s, out f))
            {
                if (tempunit.SelectedIndex == 1)
                {
                    f = (f - 32) * (0.5555556f);
                }
                if (f < -20)
                {
                    f = -20;
                }
                else if (f > 60)
                {
                    f = 60;
                }
                SetTempValue(f);
                WriteDelayTemp();
            }
            else
            {
                SetTempValue(globaldevicedata.delaytemp);
            }
        }

        /// <summary>
        /// Cancelling an edit redraws the stored temperature and sends nothing to the device.
        /// </summary>
        private void tempvalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            SetTempValue(globaldevicedata.delaytemp);
        }
    }
}
