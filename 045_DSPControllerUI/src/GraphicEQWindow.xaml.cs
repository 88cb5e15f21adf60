/*
 * Hosts a 31-band graphic equalizer editor for two channels. It keeps the sliders, bypass boxes,
 * shared quality box and filter-type combo in step with the shared device data, the bode plot and
 * the device. User edits update two parallel stores: the channel record `graphiceq[c]` and the
 * per-band records `graphicseqarray[c,k]`. The code then recomputes the band parameters from the
 * plot's sample rate, redraws the plot and writes the change to the device. Programmatic updates
 * go through `SetLevel`, `SetBypass` and `SelectType`, which clear `enable_events` so the control
 * handlers do not send the value back. A timer fingerprint and clipboard copy/paste of a whole
 * bank round out the refresh paths.
 */
using DSP;
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace DSPControllerUI
{
    public partial class GraphicEQWindow : UserControl
    {
        /// <summary>
        /// Shared device state that every handler reads and writes; it must be assigned before any
        /// control event or timer tick arrives.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Last `lParam` seen by `OnTimer`; it starts at 0, so a first tick carrying 0 is treated
        /// as unchanged.
        /// </summary>
        int fingerprint;
        /// <summary>
        /// Assigned from outside after construction; `Window_IsVisibleChanged` returns early while
        /// it is still null.
        /// </summary>
        public Bodeplot bodeplot;
        private int channel;        // Active channel (0 or 1)

        /// <summary>
        /// Gate for the control handlers. It defaults to false and only becomes true after
        /// `SetLevel`, `SelectType` or a changing `SetBypass` has run, so user edits are ignored
        /// until then.
        /// </summary>
        bool enable_events;
        
        // For highlighting the sliders when they are bypassed
        Style RedSliderStyle;
        Style GreenSliderStyle;
        Style GraySliderStyle;
        Style OrangeSliderStyle;

        /// <summary>
        /// Index k of these arrays holds the control named k+1. The handlers parse each control's
        /// Tag as an index into them, so each Tag must hold its 0-based position.
        /// </summary>
        public RadioButton[] inp = new RadioButton[2];
        private CheckBox[] bypass = new CheckBox[31];
        private Slider[] level = new Slider[31];

        /// <summary>
        /// Copy is always executable. Paste is only executable while the clipboard holds data under
        /// the format name that `copyeqbank_Click` writes.
        /// </summary>
        public static RoutedCommand CopyEQFilterBankCommand = new RoutedCommand("CopyEQFilterBankCommand", typeof(MasterEQWindow));
        public static RoutedCommand PasteEQFilterBankCommand = new RoutedCommand("PasteEQFilterBankCommand", typeof(MasterEQWindow));

        // Filter types
        enum FT
        {
            /// <summary>
            /// `GetFilterType` maps these values onto `FILTERTYPES`; they are compared with the
            /// filter-type combo's `SelectedIndex`, so their order must match the combo's items.
            /// </summary>
            S = 0,
            C = 1,
            P = 2
        };

        /// <summary>
        /// Resolves the slider styles and fills the control arrays; `FindResource` throws if a
        /// style key is missing from the resources.
        /// </summary>
        public GraphicEQWindow()
        {
            InitializeComponent();

            // Get the Style resource for each color slider
            RedSliderStyle = (Style)FindResource("GEQRedSlider");
            GraySliderStyle = (Style)FindResource("GEQGraySlider");
            GreenSliderStyle = (Style)FindResource("GEQGreenSlider");
            OrangeSliderStyle = (Style)FindResource("GEQOrangeSlider");

            bypass[0] = bypass1;
            level[0] = level1;

            bypass[1] = bypass2;
            level[1] = level2;

            bypass[2] = bypass3;
            level[2] = level3;

            bypass[3] = bypass4;
            level[3] = level4;

            bypass[4] = bypass5;
            level[4] = level5;

            bypass[5] = bypass6;
            level[5] = level6;

            bypass[6] = bypass7;
            level[6] = level7;

            bypass[7] = bypass8;
            level[7] = level8;

            bypass[8] = bypass9;
            level[8] = level9;

            bypass[9] = bypass10;
            level[9] = level10;

            bypass[10] = bypass11;
            level[10] = level11;

            bypass[11] = bypass12;
            level[11] = level12;

            bypass[12] = bypass13;
            level[12] = level13;

            bypass[13] = bypass14;
            level[13] = level14;

            bypass[14] = bypass15;
            level[14] = level15;

            bypass[15] = bypass16;
            level[15] = level16;

            bypass[16] = bypass17;
            level[16] = level17;

            bypass[17] = bypass18;
            level[17] = level18;

            bypass[18] = bypass19;
            level[18] = level19;

            bypass[19] = bypass20;
            level[19] = level20;

            bypass[20] = bypass21;
            level[20] = level21;

            bypass[21] = bypass22;
            level[21] = level22;

            bypass[22] = bypass23;
            level[22] = level23;

            bypass[23] = bypass24;
            level[23] = level24;

            bypass[24] = bypass25;
            level[24] = level25;

            bypass[25] = bypass26;
            level[25] = level26;

            bypass[26] = bypass27;
            level[26] = level27;

            bypass[27] = bypass28;
            level[27] = level28;

            bypass[28] = bypass29;
            level[28] = level29;

            bypass[29] = bypass30;
            level[29] = level30;

            bypass[30] = bypass31;
            level[30] = level31;

            // Placeholder text; `SetQuality` replaces it once a channel is brought to the
            // foreground.
            this.quality.Text = "0,0";
            this.inp[0] = inp1;
            this.inp[1] = inp2;
        }

        /// <summary>
        /// Computes every band response and the combined curves for both channels and draws them;
        /// `bodeplot` must already be assigned.
        /// </summary>
        public void Init()
        {
            for (int c = 0; c < 2; c++)
            {
                for (int i = 0; i < 31; i++)
                    bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, c, i);

                // The per-channel steps come after all 31 per-band calculations, the same order
                // used in every handler below.
                bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, c);
                bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, c);
                bodeplot.UpdatePolyLine0(c);
            }             
        }

        ////////////////////////////////////////////
        //
        //  
        //  Set the controls and bypass buttons to match the graphic eq settings. This is
        //  called when we change the speaker via the Speaker Buttons
        //
        //
        /////////////////////////////////////////////
        void UpdateSlidersAndBypass(int chan)
        {
            // Moves each slider and bypass box without raising events. It is reached through the
            // `Channel` setter, which has already stored the new channel.
            for (int k = 0; k < 31; k++)
            {
                SetLevel(chan, k, globaldevicedata.graphicseqarray[this.Channel, k].eq.gain);
                SetBypass(chan, k, globaldevicedata.graphicseqarray[this.Channel, k].eq.bypass);
            }
        }


        //////////////////////////////////////////////////////////
        //
        //  The Timer callback expects a return value of 0 on success!
        //  Check the state of the controls of the device. If the device
        //  state has changed, then update all the controls in the display
        //  ONLY change the device state! Do not send any notifications.
        //
        /////////////////////////////////////////////////////////
        public int OnTimer(int wParam, int lParam)
        {

            // An unchanged fingerprint means nothing changed on the device side, so the tick
            // returns at once.
            if (fingerprint == lParam)
                return 0;

            fingerprint = lParam;

            // Check all bands in the EQ. This check may be larger than needed,
            // but the EQ wont' be updated much, so it is easiest to check the    
            // whole thing and help ensure it's status is up to date on the GUI.
            for (int p = 0; p < 2; p++)
            {
                // Only the displayed channel has controls to refresh. The other channel's data
                // stays in `globaldevicedata` and is shown when that channel is selected.
                for (int k = 0; k < 31; k++)
                {
                    // Update the sliders and bypassed drawing in case the device thinks
                    // something changed (like when we update this from the other control panel)
                    if (Channel == p)
                    {
                        // `SetLevel` and `SetBypass` suppress the handlers, so this refresh only
                        // changes the display and never writes back to the device.
                        SetLevel(p, k, globaldevicedata.graphicseqarray[this.Channel, k].eq.gain);
                        SetBypass(p, k, globaldevicedata.graphicseqarray[this.Channel, k].eq.bypass);
                    }
                }

                // Update the quality and filter type
                if (Channel == p)
                {
                    SetQuality(globaldevicedata.graphiceq[p].quality);
                    SelectType((byte)globaldevicedata.graphiceq[p].filter);
                }
            }
            // Always 0, as the timer caller expects.
            return 0;
        }

        // when a speaker selector is clicked
        private void channel_Click(object sender, RoutedEventArgs e)
        {
            // The radio button's Tag holds the channel number (0 or 1). Setting `Channel` redraws
            // the whole bank for it.
            int chan = int.Parse((sender as RadioButton).Tag.ToString());
            this.Channel = chan;
        }

        //
        // Set y axis to 25db
        //
        private void db_Click(object sender, RoutedEventArgs e)
        {
            // The plot keeps the 50 dB flag, so the 25 dB button maps to its inverse.
            bodeplot.Show50db = !rb25db.IsChecked.Value;
        }

        
        //
        //  select to view magnitude or phase
        //
        private void magnitudebtn_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowMagnitude = magnitudebtn.IsChecked.Value;
        }

        /// <summary>
        /// Handles notifications from the bode plot. It recolours a highlighted slider, or picks up
        /// a gain or quality the plot has already stored in `graphiceq`, then refreshes and writes
        /// the channel. It always returns 0.
        /// </summary>
        public int BodeplotNotify(Bodeplot.NotifyInfo ni)
        {
            switch (ni.ni)
            {
                case Bodeplot.NOFIFYINFO.HIGHLIGHT:
                    // Highlight colour follows the displayed channel: green for 0 and orange for
                    // 1. Removing the highlight restores gray.
                    if (ni.b)
                    {
                        switch (channel)
                        {
                            case 0:
                                level[ni.filterpoint].Style = GreenSliderStyle;
                                break;
                            case 1:
                                level[ni.filterpoint].Style = OrangeSliderStyle;
                                break;
                        }
                    }
                    else
                    {
                        level[ni.filterpoint].Style = GraySliderStyle;
                    }
                    break;
                case Bodeplot.NOFIFYINFO.FREQGAIN:
                    // The plot has already written the new gain into `v`. The slider is moved
                    // without events, then the whole channel record is sent, with `filterpoint` as
                    // the band index.
                    SetLevel(Channel, ni.filterpoint, globaldevicedata.graphiceq[Channel].v[ni.filterpoint]);
                    int ret = DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.GRAPHICEQ, Channel, ni.filterpoint, ref globaldevicedata.graphiceq[Channel]);
                    break;
                case Bodeplot.NOFIFYINFO.QUALITY:
                    // The new quality is read from the channel record, and all 31 bands are
                    // recalculated because the quality is shared by the whole bank.
                    SetQuality(globaldevicedata.graphiceq[Channel].quality);

                    for (int k = 0; k < 31; k++)
                    {
                        globaldevicedata.graphicseqarray[Channel, k].Parameter(bodeplot.GetSampleRate());
                        bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, k);
                    }

                    bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
                    bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
                    bodeplot.UpdatePolyLine0(Channel);
                    // The whole channel record is sent, with band index 0.
                    DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.GRAPHICEQ, Channel, 0, ref globaldevicedata.graphiceq[Channel]);
                    break;

            }
            return (0);
        }


        /// <summary>
        /// `c` is not used; the slider of the displayed bank is set. Turning `enable_events` off
        /// around the assignment keeps `level_ValueChanged` from treating it as a user edit.
        /// </summary>
        public void SetLevel(int c, int eq, float fval)
        {
            enable_events = false;
            level[eq].Value = fval;
            enable_events = true;
        }


        /// <summary>
        /// Maps the combo index to a filter type: 0→PEQ, 1→CONSTANT_Q, 2→PROPORTIONAL_Q. Any other
        /// value falls through to CONSTANT_Q.
        /// </summary>
        public static FILTERTYPES GetFilterType(byte ft)
        {
            switch ((FT)(ft))
            {
                case FT.S:
                    return FILTERTYPES.PEQ;
                case FT.C:
                    return FILTERTYPES.CONSTANT_Q;
                case FT.P:
                    return FILTERTYPES.PROPORTIONAL_Q;
            }

            return FILTERTYPES.CONSTANT_Q;
        }
        //
        //  Set the filter type combo box
        //
        public void SelectType(byte ft)
        {
            // Changing `SelectedIndex` raises `eqfilter_SelectionChanged`; clearing the flag stops
            // it from calling `type` and writing to the device.
            enable_events = false;
            eqfilter.SelectedIndex = ft;
            enable_events = true;
        }

        // Update the "quality" up-down box
        public void SetQuality(float q)
        {
            // Rounds to one decimal and formats with a dot whatever the user's culture. For
            // example, 4.26 becomes "4.3", which the quality handlers can parse back with
            // `InvariantCulture`.
            float roundqual = (float)Math.Round((double)q, 1);
            string number = roundqual.ToString("F01", CultureInfo.InvariantCulture);
            this.quality.Text = number;
        }

        public void SetBypass(int c, int eq, bool b)
        {
            // Acts only when the state differs, so the slider colour is only changed on a real
            // change. Red marks a bypassed band and gray an active one.
            if (bypass[eq].IsChecked!=b)
            {
                enable_events = false;
                bypass[eq].IsChecked = b;
                enable_events = true;
                // Highlight the slider
                if (b)
                    level[eq].Style = RedSliderStyle;
                else
                    level[eq].Style = GraySliderStyle;
            }
        }


        // Limit the quality, apply it to all bands of the active channel
        // and send it to the device.
        private void q(float q)
        {
            // Clamps the quality to 3.0..10.0: 2.5 becomes 3.0 and 12 becomes 10.0. The clamped
            // value is stored, sent and shown in the box.
            if (q < 3.0) q = 3.0f; else
                if (q > 10.0f) q = 10.0f;
            
            // The quality lives in the channel record and in each of the 31 band records, so both
            // are written before recalculating.
            globaldevicedata.graphiceq[Channel].quality = q;
            for (int k = 0; k < 31; k++)
            {
                globaldevicedata.graphicseqarray[Channel, k].eq.quality = q;
                globaldevicedata.graphicseqarray[Channel, k].Parameter(bodeplot.GetSampleRate());
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, k); ;
            }

            bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
            bodeplot.UpdatePolyLine0(Channel);
            // Only the quality field is sent here, by reference, under its own data type.
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE,
                DATATYPE.GRAPHICEQ_QUAL, Channel, 0, ref globaldevicedata.graphiceq[Channel].quality);

            string number = q.ToString("F01", CultureInfo.InvariantCulture);
            this.quality.Text = number;
        }

        // Set the filter type of the whole Eq in all the filter structures
        // and send the filter type to the device.
        private void type(byte filter)
        {
            // The raw combo index is stored in the channel record, while each band gets the mapped
            // `FILTERTYPES` value. For example, index 2 stores 2 and sets every band to
            // PROPORTIONAL_Q.
            FILTERTYPES ft = GetFilterType(filter);
            // Remember the new type of EQ filter         
            globaldevicedata.graphiceq[Channel].filter = (byte)filter;

            for (int k = 0; k < 31; k++)
            {
                globaldevicedata.graphicseqarray[Channel, k].eq.type = ft;
                globaldevicedata.graphicseqarray[Channel, k].Parameter(bodeplot.GetSampleRate());
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, k);
            }

            bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
            bodeplot.UpdatePolyLine0(Channel);
            // Only the filter byte is sent, under the type-specific data type.
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE,
                DATATYPE.GRAPHICEQ_TYPE, Channel, 0, ref globaldevicedata.graphiceq[Channel].filter);
        }


        /// User Hit the "-" Arrow on shared Q spinbutton.
        private void quality_ValueDown(object sender, RoutedEventArgs e)
        {
            float val;
            string text;

            text = this.quality.Text;
            // Parsing uses the invariant culture, matching the dot written by `SetQuality`. If the
            // text does not parse, it is written back unchanged.
            if (float.TryParse(text, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out val))
            {
                // One step is 0.1. For example, "4.0" becomes 3.9, while "3.0" gives 2.9, which
                // `q` clamps back to 3.0.
                val -= 0.1f;
                q(val);
                for (int k = 0; k < 31; k++)
                {
                    globaldevicedata.graphicseqarray[Channel, k].Parameter(bodeplot.GetSampleRate());
                    bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, k); ;
                }

                bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.UpdatePolyLine0(Channel);
                return;
            }

            this.quality.Text = text;
        }
        /// User Hit the "+" arrow on the shared Q spin button.
        private void quality_ValueUp(object sender, RoutedEventArgs e)
        {
            float val;
            string text;

            text = this.quality.Text;
            if (float.TryParse(text, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out val))
            {
                // One step is 0.1. For example, "9.95" becomes 10.05, which `q` clamps to 10.0.
                val += 0.1f;
                q(val);
                for (int k = 0; k < 31; k++)
                {
                    globaldevicedata.graphicseqarray[Channel, k].Parameter(bodeplot.GetSampleRate());
                    bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, k); ;
                }

                bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.UpdatePolyLine0(Channel);
                return;
            }

            this.quality.Text = text;
        }

        /// User typed q in shared Q UpDown control.
        private void quality_ValueChanged(object sender, RoutedEventArgs e)
        {
            float val;
            string text;

            text = this.quality.Text;
            // Valid text is clamped and applied through `q`. Invalid text restores the stored
            // quality, and `q` rewrites the box with it.
            if (float.TryParse(text, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out val))
            {
                q(val);
                for (int k = 0; k < 31; k++)
                {
                    globaldevicedata.graphicseqarray[Channel, k].Parameter(bodeplot.GetSampleRate());
                    bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, k); ;
                }

                bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.UpdatePolyLine0(Channel);
                return;
            }

            q(globaldevicedata.graphiceq[Channel].quality);
        }

        /// User hit escape in q spin button control, so reset cancel the value.
        private void quality_ValueCancelled(object sender, RoutedEventArgs e)
        {
            // Reapplies the stored channel quality, which resends it to the device and rewrites
            // the box.
            q(globaldevicedata.graphiceq[Channel].quality);
            for (int k = 0; k < 31; k++)
            {
                globaldevicedata.graphicseqarray[Channel, k].Parameter(bodeplot.GetSampleRate());
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, k); ;
            }

            bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
        }
        // 
        //  Handlers for the Slide Bypass controls
        //

        private void bypass_Checked(object sender, RoutedEventArgs e)
        {
            // The checkbox Tag holds the 0-based band index, and the bypass state is recorded both
            // as a bit in the channel bitfield and in the band record.
            CheckBox cb =  sender as CheckBox;
            int eq = int.Parse(cb.Tag.ToString());

            // Highlight 
            if (enable_events)
            {
                level[eq].Style = RedSliderStyle;
                // Bit `eq` of the channel bypass field mirrors the band's `eq.bypass`.
                // `pasteeqbank_Click` keeps the same pairing.
                BIT.setonebit(ref globaldevicedata.graphiceq[this.Channel].bypass, eq, true);
                globaldevicedata.graphicseqarray[Channel, eq].eq.bypass = true;
                globaldevicedata.graphicseqarray[Channel, eq].Parameter(bodeplot.GetSampleRate());
                // Update the bode plot
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, eq);
                bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.UpdatePolyLine0(Channel);

                // Only this band's bypass flag is sent, with the band index.
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.GRAPHICEQ_BYPASS, Channel, eq, ref globaldevicedata.graphicseqarray[Channel, eq].eq.bypass);
            }
        }

        /// <summary>
        /// Mirror of `bypass_Checked`: it clears the bit and the band flag, recalculates that band
        /// and sends its flag.
        /// </summary>
        private void bypass_Unchecked(object sender, RoutedEventArgs e)
        {
            CheckBox cb = sender as CheckBox;
            int eq = int.Parse(cb.Tag.ToString());

            // Un highlight
            if (enable_events)
            {
                level[eq].Style = GraySliderStyle;
                // Update the graphiceq structure
                BIT.setonebit(ref globaldevicedata.graphiceq[this.Channel].bypass, eq, false);
                globaldevicedata.graphicseqarray[Channel, eq].eq.bypass = false;

                // Update the bode plot
                globaldevicedata.graphicseqarray[Channel, eq].Parameter(bodeplot.GetSampleRate());
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, eq);
                bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.UpdatePolyLine0(Channel);

                // Update the device
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.GRAPHICEQ_BYPASS, Channel, eq, ref globaldevicedata.graphicseqarray[Channel, eq].eq.bypass);
            }
        }


        /// <summary>
        /// Handles user slider moves. Programmatic moves through `SetLevel` are skipped by the
        /// flag.
        /// </summary>
        private void level_ValueChanged(object sender, RoutedPropertyChangedEventArgs<double> e)
        {
            Slider s = sender as Slider;
            int eq = int.Parse(s.Tag.ToString());


            if (enable_events)
            {
                // The gain is written to the channel's `v` array and to the band record in one
                // assignment, so both stores agree before the recalculation.
                globaldevicedata.graphiceq[Channel].v[eq] = globaldevicedata.graphicseqarray[Channel, eq].eq.gain = (float)s.Value;
                // Show the level
                globaldevicedata.graphicseqarray[Channel, eq].Parameter(bodeplot.GetSampleRate());
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, eq);
                bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.UpdatePolyLine0(Channel);
                // Only this band's gain is sent, with the band index.
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.GRAPHICEQ_GAIN, Channel, eq, ref globaldevicedata.graphiceq[Channel].v[eq]);
            }
        }

        /// <summary>
        /// Ignored while `SelectType` is setting the combo from stored data.
        /// </summary>
        private void eqfilter_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)
                type((byte)(eqfilter.SelectedIndex));
        }

        /// <summary>
        /// Points the plot at channel `c`, then loads that channel's sliders, bypass boxes, quality
        /// and filter type from the stored data without sending anything.
        /// </summary>
        public void BringEQBankToForeground(int c)
        {
            bodeplot.ActiveChannel = c;
            UpdateSlidersAndBypass(c);
            SetQuality(globaldevicedata.graphiceq[Channel].quality);
            SelectType((byte)globaldevicedata.graphiceq[Channel].filter);
        }

        /// <summary>
        /// Setting the channel always redraws the bank, even if the value is the same as before.
        /// </summary>
        public int Channel
        {
            get { return channel; }
            set
            {
                channel = value;
                BringEQBankToForeground(value);
            }

        }

        /// <summary>
        /// Always executable.
        /// </summary>
        public void CopyEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        public void PasteEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Enabled only while the clipboard holds a bank under the format name that
            // `copyeqbank_Click` uses.
            e.CanExecute = (Clipboard.ContainsData("GRAPHICEQFILTERBANK"));
        }

        public void PasteEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// The menu item's Tag picks the target channel, which need not be the displayed one.
        /// </summary>
        private void pasteeqbank_Click(object sender, RoutedEventArgs e)
        {
            int n0,n1;
            MenuItem mi = sender as MenuItem;
            int chan = int.Parse(mi.Tag.ToString());
            // The bank arrives as the bytes that `copyeqbank_Click` marshalled. Reading
            // `Marshal.SizeOf` bytes and copying them through an unmanaged buffer rebuilds the
            // structure.
            MemoryStream memoryStream = (MemoryStream)Clipboard.GetData("GRAPHICEQFILTERBANK");            
            GRAPHICEQBANK gb;
            gb = new GRAPHICEQBANK();
            n0 = Marshal.SizeOf(gb);
            byte[] data0 = new byte[n0];
            memoryStream.Read(data0, 0, n0);
            IntPtr ptr = Marshal.AllocHGlobal(n0);
            Marshal.Copy(data0, 0, ptr, n0);
            gb = (GRAPHICEQBANK)Marshal.PtrToStructure(ptr, typeof(GRAPHICEQBANK));
            Marshal.FreeHGlobal(ptr);

            // Caps the band count at 31 so the loop stays inside the per-channel arrays. For
            // example, a stored count of 40 copies only 31 bands.
            if (gb.nrofeq > 31) gb.nrofeq = 31;
            for (n1 = 0; n1 < gb.nrofeq; n1++)
            {
                globaldevicedata.graphicseqarray[chan, n1].eq = gb.eqs[n1];
                globaldevicedata.graphiceq[chan].v[n1] = globaldevicedata.graphicseqarray[chan, n1].eq.gain;
                // Each pasted band refreshes the gain array and the bypass bit from its record,
                // keeping the channel record consistent with the bands.
                BIT.setonebit(ref globaldevicedata.graphiceq[chan].bypass, n1, globaldevicedata.graphicseqarray[chan, n1].eq.bypass);  // True=bypass
                globaldevicedata.graphicseqarray[chan, n1].Parameter(bodeplot.GetSampleRate());
                // Controls only exist for the displayed channel. Pasting into the other channel
                // updates data, the plot and the device only.
                if (Channel == chan)
                {
                    SetLevel(chan,n1,globaldevicedata.graphicseqarray[chan, n1].eq.gain);
                    SetBypass(chan,n1,globaldevicedata.graphicseqarray[chan, n1].eq.bypass);
                }
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, chan, n1);
            }            
            bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, chan);
            bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, chan);
            bodeplot.UpdatePolyLine0(chan);
            // After all bands are in place, the whole channel record is sent once.
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.GRAPHICEQ, chan, 0, ref globaldevicedata.graphiceq[chan]);            
        }
        /// <summary>
        /// Marshals all 31 band records of the chosen channel into a byte block and puts it on the
        /// clipboard, in the form that `pasteeqbank_Click` reads back.
        /// </summary>
        private void copyeqbank_Click(object sender, RoutedEventArgs e)
        {
            int n0,n1;
            MenuItem mi = sender as MenuItem;
            int chan = int.Parse(mi.Tag.ToString());

            GRAPHICEQBANK gb;
            gb = new GRAPHICEQBANK();
            gb.eqs = new EQPARAMETER[31];
            // The marshalled size is fixed by the structure's layout, and the same size is read
            // back on paste.
            n0 = Marshal.SizeOf(gb);

            gb.nrofeq = 31;
            for (n1 = 0; n1 < 31; n1++)
            {
                gb.eqs[n1] = globaldevicedata.graphicseqarray[chan, n1].eq;
            }

            byte[] data0 = new byte[n0];

            MemoryStream memoryStream = new MemoryStream(n0);
            IntPtr ptr = Marshal.AllocHGlobal(n0);
            Marshal.StructureToPtr(gb, ptr, true);
            Marshal.Copy(ptr, data0, 0, n0);
            memoryStream.Write(data0, 0, n0);
            // The stream is stored under the custom format name that the paste handler and its
            // CanExecute check look for.
            Clipboard.SetData("GRAPHICEQFILTERBANK", memoryStream);                   
            Marshal.FreeHGlobal(ptr);            
        }
        // 
        //  Toggle the display/timertimer of this dialog.
        //
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Visibility can change before the host assigns `bodeplot`.
            if (bodeplot == null)
                return;

            if ((bool)e.NewValue)
            {
                bodeplot.Visibility = Visibility.Visible;
                // On show, the shared plot is switched to graphic-EQ data for the current channel,
                // and the radio buttons are set from the plot's own display flags.
                bodeplot.Format = DATATYPE.GRAPHICEQ;
                bodeplot.ActiveChannel = Channel;
                this.rb25db.IsChecked = !bodeplot.Show50db;
                this.rb50db.IsChecked = bodeplot.Show50db;
                this.magnitudebtn.IsChecked = bodeplot.ShowMagnitude;
                this.phasebtn.IsChecked = !bodeplot.ShowMagnitude;
            }
            else
                bodeplot.Visibility = Visibility.Hidden;

        }
        /// <summary>
        /// Space resets the focused band to 0 dB, keeping the same store-recalculate-send order as
        /// `level_ValueChanged`.
        /// </summary>
        private void level_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Space)
            {
                Slider s = sender as Slider;
                int eq = int.Parse(s.Tag.ToString());
                // Set back to 0
                if (enable_events)
                {
                    globaldevicedata.graphiceq[Channel].v[eq] = globaldevicedata.graphicseqarray[Channel, eq].eq.gain = 0;
                    // Show the level
                    globaldevicedata.graphicseqarray[Channel, eq].Parameter(bodeplot.GetSampleRate());
                    bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, eq);
                    bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
                    bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
                    bodeplot.UpdatePolyLine0(Channel);
                    DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.GRAPHICEQ_GAIN, Channel, eq, ref globaldevicedata.graphiceq[Channel].v[eq]);
                    // The slider is moved last, with events off, so it shows the reset gain
                    // without a second write to the device.
                    SetLevel(Channel, eq, globaldevicedata.graphicseqarray[Channel, eq].eq.gain);
                }
            }
        }

        private void level_MouseWheel(object sender, MouseWheelEventArgs e)
        {
            Slider s = sender as Slider;
            int eq = int.Parse(s.Tag.ToString());

            if (enable_events)
            {
                // Each wheel notch moves the gain by 1 dB, whatever the size of e.Delta, within the slider's range.
                if (e.Delta > 0)
                {
                    // For example, if Maximum were 12, a gain of 11.5 would become 12 rather than
                    // 12.5.
                    globaldevicedata.graphiceq[Channel].v[eq] = globaldevicedata.graphicseqarray[Channel, eq].eq.gain = (float)Math.Min(s.Maximum, globaldevicedata.graphicseqarray[Channel, eq].eq.gain + 1);
                }
                else
                {
                    // The mirrored case: the gain never goes below the slider's Minimum.
                    globaldevicedata.graphiceq[Channel].v[eq] = globaldevicedata.graphicseqarray[Channel, eq].eq.gain = (float)Math.Max(s.Minimum, globaldevicedata.graphicseqarray[Channel, eq].eq.gain - 1);
                }
                // Show the level
                globaldevicedata.graphicseqarray[Channel, eq].Parameter(bodeplot.GetSampleRate());
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, eq);
                bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.UpdatePolyLine0(Channel);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.GRAPHICEQ_GAIN, Channel, eq, ref globaldevicedata.graphiceq[Channel].v[eq]);
                // The slider is moved without raising `level_ValueChanged`, which would otherwise
                // write the gain a second time.
                SetLevel(Channel, eq, globaldevicedata.graphicseqarray[Channel, eq].eq.gain);
            }
        }

        /// <summary>
        /// After confirmation, sets all 31 gains of the displayed channel to 0 dB and leaves
        /// bypass, quality and type as they are.
        /// </summary>
        private void eqflat_Click(object sender, RoutedEventArgs e)
        {
            // The dialog defaults to No, so only an explicit Yes flattens the bank.
            if (MessageBox.Show("All Filter will be reset!\nDo you want to continue?", "Flatten EQ", MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No, MessageBoxOptions.None) != MessageBoxResult.Yes)
                return;

            int n;
            for (n = 0; n < 31; n++)
            {
                globaldevicedata.graphiceq[Channel].v[n] = globaldevicedata.graphicseqarray[Channel, n].eq.gain = 0;
                // Show the level
                globaldevicedata.graphicseqarray[Channel, n].Parameter(bodeplot.GetSampleRate());
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, n);
                SetLevel(Channel, n, globaldevicedata.graphicseqarray[Channel, n].eq.gain);
            }
            bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
            bodeplot.UpdatePolyLine0(Channel);
            // One write of the whole channel record replaces 31 per-band gain writes.
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.GRAPHICEQ, Channel, 0, ref globaldevicedata.graphiceq[Channel]);
        }
    }
}
