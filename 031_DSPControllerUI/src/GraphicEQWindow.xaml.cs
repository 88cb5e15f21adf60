/*
 * Provides the code-behind for a 31-band graphic equaliser panel with two channels, using the
 * slider and checkbox arrays as views of the shared DEVICE data. User edits follow one fixed
 * sequence: write the new value into graphiceq and graphicseqarray, call Parameter with the plot's
 * sample rate, recalculate the changed filters, run CalculateFilter0, CalculateFilter00 and
 * UpdatePolyLine0, then send a WRITE through DeviceInterface. Updates coming from the device or
 * the plot go the other way, through SetLevel, SetBypass, SetQuality and SelectType. Those four
 * methods clear enable_events while they change controls, so the change handlers do not write the
 * values back to the device. globaldevicedata and bodeplot are public fields that are never
 * assigned here, so they must be set before Init or any handler runs.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media.Animation;
using System.Runtime.InteropServices;
using System.IO;
using System.Globalization;


namespace DSPControllerUI
{
    public partial class GraphicEQWindow : UserControl
    {
        /// <summary>
        /// Shared device state; graphiceq holds one packed record per channel and graphicseqarray
        /// holds one entry per channel and band.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Last lParam value seen by OnTimer; a repeated value means nothing changed, so the
        /// refresh is skipped.
        /// </summary>
        int fingerprint;
        public Bodeplot bodeplot;
        static public RoutedCommand CopyEQFilterBankCommand = new RoutedCommand("CopyEQFilterBankCommand", typeof(MasterEQWindow));
        static public RoutedCommand PasteEQFilterBankCommand = new RoutedCommand("PasteEQFilterBankCommand", typeof(MasterEQWindow));
        /// <summary>
        /// The two channel radio buttons, filled in by the constructor.
        /// </summary>
        public RadioButton[] inp = new RadioButton[2];
        /// <summary>
        /// Band checkboxes indexed 0 to 30; each control's Tag must parse to its own index, because
        /// the handlers use the parsed Tag as the array index.
        /// </summary>
        CheckBox[] bypass = new CheckBox[31];
        /// <summary>
        /// Band sliders indexed 0 to 30, under the same Tag-equals-index rule as the bypass
        /// checkboxes.
        /// </summary>
        Slider[] level = new Slider[31];
        /// <summary>
        /// Backing field for Channel; BodeplotNotify reads it directly, which does not trigger the
        /// refresh that the property setter runs.
        /// </summary>
        int channel;
        public GraphicEQWindow()
        {
            // The four slider styles are looked up by resource key; FindResource throws if a key
            // is missing, so the resource dictionary must define all four.
            InitializeComponent();
            RedSliderStyle = (Style)this.FindResource("GEQRedSlider");
            GraySliderStyle = (Style)this.FindResource("GEQGraySlider"); 
            GreenSliderStyle = (Style)this.FindResource("GEQGreenSlider");
            OrangeSliderStyle = (Style)this.FindResource("GEQOrangeSlider");

            // Maps the generated per-band controls into arrays so the rest of the class can
            // address any band by a 0-based index.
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
            quality.Text = "0,0";
            inp[0] = inp1;
            inp[1] = inp2;
        }
        /// <summary>
        /// Computes the plot curves for both channels from the current device data: the 31 per-band
        /// filters first, then the combined steps. It must run after bodeplot and globaldevicedata
        /// are assigned.
        /// </summary>
        public void Init()
        {
            for (int c = 0; c < 2; c++)
            {
                for (int i = 0; i < 31; i++)
                {
                    bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, c, i);
                }
                // The combined calculations run only after all 31 bands of the channel are done;
                // every handler in this class keeps the same order.
                bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, c);
                bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, c);
                bodeplot.UpdatePolyLine0(c);
            }
        }
        void UpdateSlidersAndBypass(int chan)
        {
            // Pushes each band's stored gain and bypass flag into the controls through the
            // setters, which keep enable_events off so nothing is sent back to the device.
            for (int i = 0; i < 31; i++)
            {
                SetLevel(chan, i, globaldevicedata.graphicseqarray[Channel, i].eq.gain);
                SetBypass(chan, i, globaldevicedata.graphicseqarray[Channel, i].eq.bypass);
            }
        }
        /// <summary>
        /// Timer callback that refreshes the visible channel's controls from device data. If lParam
        /// matches the previous value, it returns 0 at once and changes nothing.
        /// </summary>
        public int OnTimer(int wParam, int lParam)
        {
            if (fingerprint == lParam)
                return 0;
            fingerprint = lParam;
            for (int c = 0; c < 2; c++)
            {
                for (int i = 0; i < 31; i++)
                {
                    // Only the channel currently on screen is copied into the controls, because
                    // all the sliders and checkboxes belong to that one channel.
                    if (Channel == c)
                    {
                        SetLevel(c, i, globaldevicedata.graphicseqarray[Channel, i].eq.gain);
                        SetBypass(c, i, globaldevicedata.graphicseqarray[Channel, i].eq.bypass);
                    }
                }
                if (Channel == c)
                {
                    // Quality and filter type are channel-wide values, so each is set once per
                    // channel and not once per band.
                    SetQuality(globaldevicedata.graphiceq[c].quality);
                    SelectType(globaldevicedata.graphiceq[c].filter);
                }
                
            }
            return 0;
        }
        private void channel_Click(object sender, RoutedEventArgs e)
        {
            RadioButton rb = sender as RadioButton;
            // The radio button's Tag holds the channel number, 0 or 1; assigning Channel goes
            // through the setter, which reloads every control for that channel.
            int c = int.Parse(rb.Tag.ToString());
            Channel = c;

        }
        private void db_Click(object sender, RoutedEventArgs e)
        {
            // The 25 dB radio button being unchecked means the 50 dB scale is selected.
            bodeplot.Show50db = !rb25db.IsChecked.Value;
        }
        private void magnitudebtn_Click(object sender, RoutedEventArgs e)
        {
            bodeplot.ShowMagnitude = magnitudebtn.IsChecked.Value;
        }
        /// <summary>
        /// Handles callbacks from the plot. HIGHLIGHT recolours one band's slider, FREQGAIN applies
        /// one band's gain that was dragged on the plot, and QUALITY applies a new channel quality.
        /// It returns 0 in every case.
        /// </summary>
        public int BodeplotNotify(Bodeplot.NotifyInfo ni)
        {
            switch (ni.ni)
            {
                case Bodeplot.NOFIFYINFO.HIGHLIGHT:
                    {
                        switch (ni.b)
                        {
                            case true:
                                // A highlighted band is shown green on channel 0 and orange on
                                // channel 1; on any other channel value the style stays unchanged.
                                switch (channel)
                                {
                                    case 0:
                                        level[ni.filterpoint].Style = GreenSliderStyle;
                                        break;
                                    case 1:
                                        level[ni.filterpoint].Style = OrangeSliderStyle;
                                        break;
                                }
                                return 0;
                            case false:
                                // Ending a highlight always sets gray, even when the band is
                                // bypassed and its slider was red.
                                level[ni.filterpoint].Style = GraySliderStyle;
                                break;
                        }
                    }
                    break;
                case Bodeplot.NOFIFYINFO.FREQGAIN:
                    // The plot has already stored the new gain in graphiceq.v, so the value is
                    // read from there. The whole channel record is sent, with ni.filterpoint as
                    // the index argument.
                    SetLevel(Channel, ni.filterpoint, globaldevicedata.graphiceq[Channel].v[ni.filterpoint]);
                    DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.GRAPHICEQ, Channel, ni.filterpoint, ref globaldevicedata.graphiceq[Channel]);
                    break;
                case Bodeplot.NOFIFYINFO.QUALITY:
                    SetQuality(globaldevicedata.graphiceq[Channel].quality);
                    // A quality change affects every band, so all 31 parameter sets and curves are
                    // rebuilt before the full channel record is written with index 0.
                    for (int i = 0; i < 31; i++)
                    {
                        globaldevicedata.graphicseqarray[Channel, i].Parameter(bodeplot.GetSampleRate());
                        bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, i);
                    }
                    bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
                    bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
                    bodeplot.UpdatePolyLine0(Channel);
                    DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.GRAPHICEQ, Channel, 0, ref globaldevicedata.graphiceq[Channel]);
                    break;
            }
            return 0;
        }
        /// <summary>
        /// Moves one slider without firing a device write: enable_events is cleared around the
        /// assignment so level_ValueChanged ignores the change. The c argument is not used.
        /// </summary>
        public void SetLevel(int c,int eq,float fval)
        {
            enable_events = false;
            level[eq].Value = fval;
            enable_events = true;
        }
        /// <summary>
        /// The enum's declaration order fixes the stored filter-type bytes: S is 0, C is 1 and P is
        /// 2. These same numbers are used as the combo box's SelectedIndex.
        /// </summary>
        enum FT { S, C, P, };
        /// <summary>
        /// Converts a stored byte into a DSP filter type: 0 gives PEQ, 2 gives PROPORTIONAL_Q, and
        /// 1 or any out-of-range byte gives CONSTANT_Q.
        /// </summary>
        public static DSP.FILTERTYPES GetFilterType(byte ft)
        {
            switch ((FT)ft)
            {
                case FT.S:
                    return DSP.FILTERTYPES.PEQ;
                case FT.P:
                    return DSP.FILTERTYPES.PROPORTIONAL_Q;
                case FT.C:
                default:
                    return DSP.FILTERTYPES.CONSTANT_Q;
            }
        }
        /// <summary>
        /// Inverse of GetFilterType; any type other than PEQ or PROPORTIONAL_Q maps to byte 1, so a
        /// CONSTANT_Q bank is stored as 1.
        /// </summary>
        private static byte GetFilterByte(DSP.FILTERTYPES t)
        {
            switch (t)
            {
                case DSP.FILTERTYPES.PEQ:
                    return (byte)FT.S;
                case DSP.FILTERTYPES.PROPORTIONAL_Q:
                    return (byte)FT.P;
                default:
                    return (byte)FT.C;
            }
        }
        public void SelectType(byte ft)
        {
            enable_events = false;
            // The byte goes into SelectedIndex unchanged, so combo box item i must match FT value
            // i.
            eqfilter.SelectedIndex = ft;
            enable_events = true;
        }
        /// <summary>
        /// Shows the quality rounded to one decimal in invariant culture, for example 4.26 becomes
        /// "4.3". Because of the invariant culture, the TryParse calls in the quality handlers can
        /// read it back.
        /// </summary>
        public void SetQuality(float q)
        {
            float fval = (float)Math.Round(q, 1);
            string s = fval.ToString("F01", CultureInfo.InvariantCulture);
            quality.Text = s;
        }
        public void SetBypass(int c,int eq,bool b)
        {
            // Does nothing when the checkbox already matches, so the slider style is left as it is
            // in that case. The event guard stops the bypass handlers from sending a write.
            if (bypass[eq].IsChecked != b)
            {
                enable_events = false;
                bypass[eq].IsChecked = b;
                enable_events = true;
                if (b == true)
                {
                    // A red slider marks a bypassed band; gray marks an active one.
                    level[eq].Style = RedSliderStyle;
                }
                else
                {
                    level[eq].Style = GraySliderStyle;
                }
            }
        }
        /// <summary>
        /// Switches the plot and every control to channel c. Callers pass the channel that has just
        /// been stored in Channel.
        /// </summary>
        public void BringEQBankToForeground(int c)
        {
            bodeplot.ActiveChannel = c;
            UpdateSlidersAndBypass(c);
            SetQuality(globaldevicedata.graphiceq[Channel].quality);
            SelectType(globaldevicedata.graphiceq[Channel].filter);
        }
        public int Channel
        {
            get { return channel; }
            // Storing the value first matters, because BringEQBankToForeground and the routines it
            // calls read Channel.
            set
            {
                channel = value;
                BringEQBankToForeground(value);
            }
        }

        /// <summary>
        /// Applies a channel-wide quality. The value is clamped to 3.0 through 10.0, so 2.9 becomes
        /// 3.0 and 10.4 becomes 10.0. It is stored on the channel and on all 31 bands, the curves
        /// are rebuilt, only the quality field is sent as GRAPHICEQ_QUAL, and the text box shows
        /// the clamped value.
        /// </summary>
        void q(float q)
        {
            if (q < 3.0f)
                q = 3.0f;
            if (q > 10.0f)
                q = 10.0f;
            globaldevicedata.graphiceq[Channel].quality = q;

            for (int i = 0; i < 31; i++)
            {
                globaldevicedata.graphicseqarray[Channel, i].eq.quality = q;
                globaldevicedata.graphicseqarray[Channel, i].Parameter(bodeplot.GetSampleRate());
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, i);
            }
            bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
            bodeplot.UpdatePolyLine0(Channel);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.GRAPHICEQ_QUAL, Channel, 0, ref globaldevicedata.graphiceq[Channel].quality);
            string s = q.ToString("F01", CultureInfo.InvariantCulture);
            quality.Text = s;
        }
        /// <summary>
        /// Applies a channel-wide filter type. It stores the raw byte on the channel and the
        /// converted DSP type on every band, rebuilds the curves, and sends only the filter byte as
        /// GRAPHICEQ_TYPE.
        /// </summary>
        void type(byte filter)
        {
            DSP.FILTERTYPES ft = GetFilterType(filter);
            globaldevicedata.graphiceq[Channel].filter = filter;
            for (int i = 0; i < 31; i++)
            {
                globaldevicedata.graphicseqarray[Channel, i].eq.type = ft;
                globaldevicedata.graphicseqarray[Channel, i].Parameter(bodeplot.GetSampleRate());
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, i);
            }
            bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
            bodeplot.UpdatePolyLine0(Channel);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.GRAPHICEQ_TYPE, Channel, 0, ref globaldevicedata.graphiceq[Channel].filter);
        }

        /// <summary>
        /// Spin-down step of 0.1: "4.0" becomes 3.9. At the lower limit, "3.0" becomes 2.9, which q
        /// clamps back to 3.0. Unparsable text is written back unchanged.
        /// </summary>
        private void quality_ValueDown(object sender, RoutedEventArgs e)
        {
            string s = quality.Text;
            float q;
            if(float.TryParse(s, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out q))
            {
                q -= 0.1f;
                // this.q is needed because the local variable q hides the method of the same name.
                this.q(q);
                for (int i = 0; i < 31; i++)
                {
                    globaldevicedata.graphicseqarray[Channel, i].Parameter(bodeplot.GetSampleRate());
                    bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, i);
                }
                bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.UpdatePolyLine0(Channel);
        }
            else
            {
                quality.Text = s;
            }
        }

        /// <summary>
        /// Spin-up step of 0.1, mirroring quality_ValueDown; "10.0" goes to 10.1 and is clamped
        /// back to 10.0.
        /// </summary>
        private void quality_ValueUp(object sender, RoutedEventArgs e)
        {
            string s = quality.Text;
            float q;
           if(float.TryParse(s, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out q))
            {
                q += 0.1f;
                this.q(q);
                for (int i = 0; i < 31; i++)
                {
                    globaldevicedata.graphicseqarray[Channel, i].Parameter(bodeplot.GetSampleRate());
                    bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, i);
                }
                bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.UpdatePolyLine0(Channel);
        }
            else
            {
                quality.Text = s;
            }
        }

        /// <summary>
        /// Applies typed-in text. If the text does not parse, the stored channel quality is applied
        /// again, which also puts a valid number back in the text box and sends that value to the
        /// device.
        /// </summary>
        private void quality_ValueChanged(object sender, RoutedEventArgs e)
        {
            string s = quality.Text;
            float q;
            if (float.TryParse(s, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out q))
            {
                this.q(q);
                for (int i = 0; i < 31; i++)
                {
                    globaldevicedata.graphicseqarray[Channel, i].Parameter(bodeplot.GetSampleRate());
                    bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, i);
                }
                bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.UpdatePolyLine0(Channel);
            }
            else
            {
                this.q(globaldevicedata.graphiceq[Channel].quality);
            }

        }

        /// <summary>
        /// On cancel, the stored channel quality is applied again, which restores the text box and
        /// sends the stored value to the device once more.
        /// </summary>
        private void quality_ValueCancelled(object sender, RoutedEventArgs e)
        {
            q(globaldevicedata.graphiceq[Channel].quality);
            for (int i = 0; i < 31; i++)
            {
                globaldevicedata.graphicseqarray[Channel, i].Parameter(bodeplot.GetSampleRate());
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, i);
            }
            bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
        }



        /// <summary>
        /// Bypasses one band, using the checkbox Tag as the band index. It sets that band's bit in
        /// the channel's packed bypass mask and the band's own flag, rebuilds that band and the
        /// combined curve, and sends only the band flag as GRAPHICEQ_BYPASS.
        /// </summary>
        private void bypass_Checked(object sender, RoutedEventArgs e)
        {
            CheckBox cb = sender as CheckBox;
            int eq = int.Parse(cb.Tag.ToString());
            // Skipped while a setter is driving the checkbox, so device-originated changes are not
            // echoed back.
            if (enable_events)
            {
                level[eq].Style = RedSliderStyle;
                BIT.setonebit(ref globaldevicedata.graphiceq[Channel].bypass, eq, true);
                globaldevicedata.graphicseqarray[Channel, eq].eq.bypass = true;
                globaldevicedata.graphicseqarray[Channel, eq].Parameter(bodeplot.GetSampleRate());
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, eq);
                bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.UpdatePolyLine0(Channel);

                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.GRAPHICEQ_BYPASS, Channel, eq, ref globaldevicedata.graphicseqarray[Channel, eq].eq.bypass);
            }
        }

        /// <summary>
        /// Mirror of bypass_Checked: clears the band's bit and flag, turns the slider gray, and
        /// sends false for that band.
        /// </summary>
        private void bypass_Unchecked(object sender, RoutedEventArgs e)
        {
            CheckBox cb = sender as CheckBox;
            int eq = int.Parse(cb.Tag.ToString());
            if (enable_events)
            {
                level[eq].Style = GraySliderStyle;
                BIT.setonebit(ref globaldevicedata.graphiceq[Channel].bypass, eq, false);
                globaldevicedata.graphicseqarray[Channel, eq].eq.bypass = false;
                globaldevicedata.graphicseqarray[Channel, eq].Parameter(bodeplot.GetSampleRate());
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, eq);
                bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.UpdatePolyLine0(Channel);

                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.GRAPHICEQ_BYPASS, Channel, eq, ref globaldevicedata.graphicseqarray[Channel, eq].eq.bypass);
            }
        }


        /// <summary>
        /// Takes a user-moved slider value as the band gain. The value is stored both in the
        /// channel's v array and in the band's parameters, so the two stay in step, and only this
        /// band's v entry is sent as GRAPHICEQ_GAIN.
        /// </summary>
        private void level_ValueChanged(object sender, RoutedPropertyChangedEventArgs<double> e)
        {
            Slider sl = sender as Slider;
            int eq = int.Parse(sl.Tag.ToString());
            if (enable_events)
            {
                globaldevicedata.graphiceq[Channel].v[eq] = globaldevicedata.graphicseqarray[Channel, eq].eq.gain = (float)sl.Value;
                globaldevicedata.graphicseqarray[Channel, eq].Parameter(bodeplot.GetSampleRate());
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, eq);
                bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.UpdatePolyLine0(Channel);

                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.GRAPHICEQ_GAIN, Channel, eq, ref globaldevicedata.graphiceq[Channel].v[eq]);
            }
        }

        /// <summary>
        /// Guard shared by all change handlers. As a bool field it starts false, so the handlers
        /// ignore input until one of the setters first sets it to true.
        /// </summary>
        bool enable_events;
        Style RedSliderStyle;
        Style GreenSliderStyle;
        Style GraySliderStyle;
        Style OrangeSliderStyle;

        private void eqfilter_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)
            {
                // The combo box index is the stored filter byte, which GetFilterType maps to a DSP
                // type.
                type((byte)eqfilter.SelectedIndex);
            }
        }
        public void CopyEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Copy is always available.
            e.CanExecute = true;
        }

        public void CopyEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }
        public void PasteEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Paste is enabled only when the clipboard holds data in the custom format that
            // copyeqbank_Click writes.
            e.CanExecute = Clipboard.ContainsData("GRAPHICEQFILTERBANK");
        }

        public void PasteEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        
        /// <summary>
        /// Pastes a bank from the clipboard into the channel named by the menu item's Tag. The
        /// stream's bytes are copied into unmanaged memory and marshalled into a GRAPHICEQBANK, so
        /// the byte layout must match the struct that copyeqbank_Click writes.
        /// </summary>
        private void pasteeqbank_Click(object sender, RoutedEventArgs e)
        {
            MenuItem rb = sender as MenuItem;
            int c = int.Parse(rb.Tag.ToString());

            MemoryStream buff = (MemoryStream)Clipboard.GetData("GRAPHICEQFILTERBANK");

            DSP.GRAPHICEQBANK g = new DSP.GRAPHICEQBANK();
            int size = Marshal.SizeOf(g);
            byte[] Buffer = new byte[size];
            // Reads exactly the marshalled size of the struct; the contents then depend on the
            // stream's current position and length.
            buff.Read(Buffer, 0, size);
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.Copy(Buffer, 0, ptr, size);
            g = (DSP.GRAPHICEQBANK)Marshal.PtrToStructure(ptr, typeof(DSP.GRAPHICEQBANK));
            Marshal.FreeHGlobal(ptr);
            // Caps the band count at 31 so a larger count from the clipboard cannot index past the
            // band arrays or eqs.
            if (g.nrofeq > 31)
                g.nrofeq = 31;
            for (int i = 0; i < g.nrofeq; i++)
            {
                globaldevicedata.graphicseqarray[c, i].eq = g.eqs[i];
                globaldevicedata.graphiceq[c].v[i] = globaldevicedata.graphicseqarray[c, i].eq.gain;
                BIT.setonebit(ref globaldevicedata.graphiceq[c].bypass, i, globaldevicedata.graphicseqarray[c, i].eq.bypass);
                globaldevicedata.graphicseqarray[c, i].Parameter(bodeplot.GetSampleRate());
                // Controls change only when the pasted channel is the one on screen; the other
                // channel's data and curve are still updated.
                if (Channel == c)
                {
                    SetLevel(c, i, globaldevicedata.graphicseqarray[c, i].eq.gain);
                    SetBypass(c, i, globaldevicedata.graphicseqarray[c, i].eq.bypass);
                }
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, c, i);
            }
            bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, c);
            bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, c); 
            bodeplot.UpdatePolyLine0(c);
            // Channel-wide quality and type are taken from the first pasted band; with zero bands
            // they keep their earlier values.
            if (g.nrofeq > 0)
            {
                globaldevicedata.graphiceq[c].quality = g.eqs[0].quality;
                globaldevicedata.graphiceq[c].filter = GetFilterByte(g.eqs[0].type);
                if (Channel == c)
                {
                    SetQuality(globaldevicedata.graphiceq[c].quality);
                    SelectType(globaldevicedata.graphiceq[c].filter);
                }
            }
            // The whole channel record is sent once, after all bands are updated, with index 0.
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.GRAPHICEQ, c, 0, ref globaldevicedata.graphiceq[c]);
        }

        /// <summary>
        /// Copies the 31 band parameter sets of the Tag-selected channel to the clipboard. The bank
        /// struct is marshalled to unmanaged memory, copied to a byte array, and stored in a
        /// MemoryStream under the custom format name.
        /// </summary>
        private void copyeqbank_Click(object sender, RoutedEventArgs e)
        {
            MenuItem rb = sender as MenuItem;
            int c = int.Parse(rb.Tag.ToString());
            DSP.GRAPHICEQBANK g = new DSP.GRAPHICEQBANK();
            g.eqs = new DSP.EQPARAMETER[31];
            // The size is measured after eqs is allocated and is then used for the byte array, the
            // stream and the unmanaged buffer alike.
            int size = Marshal.SizeOf(g);
            g.nrofeq = 31;
            for (int i = 0; i < 31; i++)
            {
                g.eqs[i] = globaldevicedata.graphicseqarray[c, i].eq;
            }

            byte[] b = new byte[size];
            MemoryStream buff = new MemoryStream(size);
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(g, ptr, true);
            Marshal.Copy(ptr, b, 0, size);
            buff.Write(b, 0, size);
            Clipboard.SetData("GRAPHICEQFILTERBANK", (object)buff);
            // The unmanaged buffer is freed once its bytes are in the array.
            Marshal.FreeHGlobal(ptr);
        }

        /// <summary>
        /// When the panel becomes visible, it points the plot at graphic-EQ data for the current
        /// channel and sets the toggle buttons from the plot's own settings; when hidden, it hides
        /// the plot. It returns early until bodeplot has been assigned.
        /// </summary>
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (bodeplot == null)
                return;
            if ((bool)e.NewValue)
            {
                bodeplot.Visibility = Visibility.Visible;
                bodeplot.Format = DATATYPE.GRAPHICEQ;
                bodeplot.ActiveChannel = Channel;
                rb25db.IsChecked = !bodeplot.Show50db;
                rb50db.IsChecked = bodeplot.Show50db;
                magnitudebtn.IsChecked = bodeplot.ShowMagnitude;
                phasebtn.IsChecked = !bodeplot.ShowMagnitude;
            }
            else
            {
                bodeplot.Visibility = Visibility.Hidden;
            }
        }

        /// <summary>
        /// Space on a focused slider resets that band's gain to 0, recalculates, sends the gain,
        /// and then moves the slider with events off.
        /// </summary>
        private void level_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Space)
            {
                Slider sl = sender as Slider;
                int eq = int.Parse(sl.Tag.ToString());
                if (enable_events)
                {
                    globaldevicedata.graphiceq[Channel].v[eq] = globaldevicedata.graphicseqarray[Channel, eq].eq.gain = 0f;
                    globaldevicedata.graphicseqarray[Channel, eq].Parameter(bodeplot.GetSampleRate());
                    bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, eq);
                    bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
                    bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
                    bodeplot.UpdatePolyLine0(Channel);

                    DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.GRAPHICEQ_GAIN, Channel, eq, ref globaldevicedata.graphiceq[Channel].v[eq]);
                    SetLevel(Channel, eq, globaldevicedata.graphicseqarray[Channel, eq].eq.gain);
                }
            }
        }

        /// <summary>
        /// Each wheel notch moves the band gain by 1.0, whatever the size of Delta, clamped to the
        /// slider's range: with a maximum of 12, a gain of 11.5 goes to 12. The slider is set
        /// afterwards through SetLevel, so level_ValueChanged does not send the value a second
        /// time.
        /// </summary>
        private void level_MouseWheel(object sender, MouseWheelEventArgs e)
        {
            Slider sl = sender as Slider;
            int eq = int.Parse(sl.Tag.ToString());
            if (enable_events)
            {
                if (e.Delta > 0)
                    globaldevicedata.graphiceq[Channel].v[eq] = (globaldevicedata.graphicseqarray[Channel, eq].eq.gain = (float)Math.Min(globaldevicedata.graphicseqarray[Channel, eq].eq.gain + 1.0f, sl.Maximum));
                else
                    globaldevicedata.graphiceq[Channel].v[eq] = (globaldevicedata.graphicseqarray[Channel, eq].eq.gain = (float)Math.Max(globaldevicedata.graphicseqarray[Channel, eq].eq.gain - 1.0f, sl.Minimum));
                globaldevicedata.graphicseqarray[Channel, eq].Parameter(bodeplot.GetSampleRate());
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, eq);
                bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.UpdatePolyLine0(Channel);

                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.GRAPHICEQ_GAIN, Channel, eq, ref globaldevicedata.graphiceq[Channel].v[eq]);
                SetLevel(Channel, eq, globaldevicedata.graphicseqarray[Channel, eq].eq.gain);
            }
        }

        /// <summary>
        /// After a Yes/No prompt that defaults to No, sets every band gain on the current channel
        /// to 0 and moves all sliders. It rebuilds the combined curve once and sends the whole
        /// channel record in one write instead of 31 gain writes.
        /// </summary>
        private void eqflat_Click(object sender, RoutedEventArgs e)
        {
            if (MessageBox.Show("All Filter will be reset!\nDo you want to continue?", "Flatten EQ", 
                MessageBoxButton.YesNo, MessageBoxImage.Exclamation, 
                MessageBoxResult.No) != MessageBoxResult.Yes)
            {
                return;
            }
            for (int i = 0; i < 31; i++)
            {
                // Both copies of each gain, v and the band's parameters, are zeroed so they stay
                // equal.
                globaldevicedata.graphiceq[Channel].v[i] = globaldevicedata.graphicseqarray[Channel, i].eq.gain = 0f;
                globaldevicedata.graphicseqarray[Channel, i].Parameter(bodeplot.GetSampleRate());
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, i);
                SetLevel(Channel, i, globaldevicedata.graphicseqarray[Channel, i].eq.gain);
            }
            bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
            bodeplot.UpdatePolyLine0(Channel);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.GRAPHICEQ, Channel, 0, ref globaldevicedata.graphiceq[Channel]);
        }


    }


}
