/*
 * Edits a 31-band graphic equalizer for the selected channel. Each user change to a slider, bypass
 * box, quality box or filter-type combo is written into the shared globaldevicedata tables. The
 * handler then re-parameterises the affected band at the Bodeplot's sample rate, recomputes the
 * plot curves and sends the value to the native GraphicEQ2UI library. Updates that come from code
 * (the timer, the Bodeplot callback, channel switches, paste) go through SetLevel, SetBypass,
 * SelectType and SetQuality. These clear enable_events while they touch a control, so the change
 * handlers do not write the value back to the device. Banks are copied and pasted through the
 * clipboard as the marshalled bytes of a GRAPHICEQBANK.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using IRISNET;
using System.IO;
using System.Windows.Input;
using System.Runtime.InteropServices;
using System.Globalization;
using DSP;
using System.Windows.Controls.Primitives;


namespace DSPControllerUI
{
    public partial class GraphicEQWindow : UserControl
    {
        // Routed Commands
        public static RoutedCommand CopyEQFilterBankCommand = new RoutedCommand("CopyEQFilterBankCommand", typeof(GraphicEQWindow));
        public static RoutedCommand PasteEQFilterBankCommand = new RoutedCommand("PasteEQFilterBankCommand", typeof(GraphicEQWindow));

        /// <summary>
        /// Shared device model. graphiceq[channel] holds channel-wide quality, filter index, gain
        /// array v and bypass bit mask. graphicseqarray[channel, band] holds per-band EQ
        /// parameters. Every edit path here writes both so they stay in step.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Last lParam seen by OnTimer; an equal value means nothing has changed since the last
        /// refresh.
        /// </summary>
        int fingerprint;		// timer refresh fingerprint
        public Bodeplot bodeplot;

        /// <summary>
        /// Backing field for Channel; assign through the property instead so the plot and controls
        /// are refreshed.
        /// </summary>
        int channel = 0;		    // actual channel selected for editing
        /// <summary>
        /// Starts false, so the change handlers ignore input until the first SetLevel, SetBypass or
        /// SelectType call has run and set it to true.
        /// </summary>
        private bool enable_events;		//when "true" events are processed

        /// <summary>
        /// Red marks a bypassed band, gray the normal state, and green or orange a band highlighted
        /// on channel 0 or 1.
        /// </summary>
        private Style RedSliderStyle;
        private Style GreenSliderStyle;
        private Style GraySliderStyle;
        private Style OrangeSliderStyle;

        /// <summary>
        /// Both native calls take the device handle hdev, a command code, channel 0, a band index
        /// and the value; their return values are ignored here.
        /// </summary>
        [DllImport("GraphicEQ2UI")]
        static extern int fnIntCommand(long h, CMD cmd, int c, int idx, int v);

        [DllImport("GraphicEQ2UI")]
        static extern int fnFloatCommand(long h, CMD cmd, int c, int idx, float v);


        /// <summary>
        /// Index i holds the controls whose names end in i+1; each control's Tag is parsed back to
        /// this index by the handlers.
        /// </summary>
        CheckBox[] bypass = new CheckBox[31];
        Slider[] level = new Slider[31];

        public GraphicEQWindow()
        {
            // FindResource throws if any of the four style keys is missing from the resources.
            InitializeComponent();

            RedSliderStyle = (Style)FindResource("GEQRedSlider");
            GraySliderStyle = (Style)FindResource("GEQGraySlider");
            GreenSliderStyle = (Style)FindResource("GEQGreenSlider");
            OrangeSliderStyle = (Style)FindResource("GEQOrangeSlider");

            bypass[0] = bypass1; level[0] = level1;
            bypass[1] = bypass2; level[1] = level2;
            bypass[2] = bypass3; level[2] = level3;
            bypass[3] = bypass4; level[3] = level4;
            bypass[4] = bypass5; level[4] = level5;
            bypass[5] = bypass6; level[5] = level6;
            bypass[6] = bypass7; level[6] = level7;
            bypass[7] = bypass8; level[7] = level8;
            bypass[8] = bypass9; level[8] = level9;
            bypass[9] = bypass10; level[9] = level10;
            bypass[10] = bypass11; level[10] = level11;
            bypass[11] = bypass12; level[11] = level12;
            bypass[12] = bypass13; level[12] = level13;
            bypass[13] = bypass14; level[13] = level14;
            bypass[14] = bypass15; level[14] = level15;
            bypass[15] = bypass16; level[15] = level16;
            bypass[16] = bypass17; level[16] = level17;
            bypass[17] = bypass18; level[17] = level18;
            bypass[18] = bypass19; level[18] = level19;
            bypass[19] = bypass20; level[19] = level20;
            bypass[20] = bypass21; level[20] = level21;
            bypass[21] = bypass22; level[21] = level22;
            bypass[22] = bypass23; level[22] = level23;
            bypass[23] = bypass24; level[23] = level24;
            bypass[24] = bypass25; level[24] = level25;
            bypass[25] = bypass26; level[25] = level26;
            bypass[26] = bypass27; level[26] = level27;
            bypass[27] = bypass28; level[27] = level28;
            bypass[28] = bypass29; level[28] = level29;
            bypass[29] = bypass30; level[29] = level30;
            bypass[30] = bypass31; level[30] = level31;
            if (globaldevicedata != null)
                SetQuality(globaldevicedata.graphiceq[Channel].quality);
        }

        /// <summary>
        /// Computes the 31 band responses of channel 0, then the channel curves and the polyline;
        /// the loop bound of 1 means only channel 0 is processed. bodeplot must be assigned first.
        /// </summary>
        public void Init()
        {
            int ch;
            for (ch = 0; ch < 1; ch++)
            {
                int eq;
                for (eq = 0; eq < 31; eq++)
                {
                    bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, ch, eq);
                }
                // The channel-level calls run after all per-band calls, the same order used by
                // every path in this control.
                bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, ch);
                bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, ch);
                bodeplot.UpdatePolyLine0(ch);
            }
        }


        /// <summary>
        /// Copies the stored gain and bypass flag of each band of the current Channel into the
        /// controls through the event-suppressing setters.
        /// </summary>
        void UpdateSlidersAndBypass(int chan)
        {
            for (int eq = 0; eq < 31; eq++)
            {
                SetLevel(chan, eq, globaldevicedata.graphicseqarray[Channel, eq].eq.gain);
                SetBypass(chan, eq, globaldevicedata.graphicseqarray[Channel, eq].eq.bypass);
            }
        }

        /// <summary>
        /// Stores the combo index, updates the combo without
        /// raising device traffic, and re-parameterises all 31 bands of channel c.
        /// </summary>
        public void SetFilterType(int c, int val)
        {
            // val is a combo index in the FT range 0 to 2 and is stored as a byte.
            globaldevicedata.graphiceq[c].filter = (byte)val;
            SelectType((byte)val);
            for (int i = 0; i < 31; i++)
            {
                // Each band's type is mapped through GetFilterType, e.g. val 2 gives
                // PROPORTIONAL_Q. Nothing is sent to the device and the polyline is not redrawn
                // here.
                globaldevicedata.graphicseqarray[c, i].eq.type = GetFilterType(globaldevicedata.graphiceq[c].filter);
                FilterUpdated(c, i);
            }
        }

        /// <summary>
        /// Stores val unclamped, unlike q, which limits quality to 3..10. It shows the value
        /// rounded to one decimal, copies it into every band and re-parameterises them. No device
        /// command is sent.
        /// </summary>
        public void SetFilterQuality(int c, float val)
        {
            globaldevicedata.graphiceq[c].quality = val;
            SetQuality(globaldevicedata.graphiceq[c].quality);
            for (int i = 0; i < 31; i++)
            {
                globaldevicedata.graphicseqarray[c, i].eq.quality = globaldevicedata.graphiceq[c].quality;
                FilterUpdated(c, i);
            }
        }

        /// <summary>
        /// Re-parameterises one band from its own eq at the current sample rate and recomputes that
        /// band's response and the channel curves; callers that need the polyline redrawn call
        /// UpdatePolyLine0 themselves.
        /// </summary>
        public void FilterUpdated(int c, int eq)
        {
            globaldevicedata.graphicseqarray[c, eq].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.graphicseqarray[c, eq].eq);
            bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, c, eq);
            bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, c);
            bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, c);
        }

        /// <summary>
        /// processes any updates to the graphicEQ structure from other controls
        /// </summary>
        public int OnTimer(int wParam, int lParam)
        {
            // Refreshes only when lParam differs from the stored fingerprint. Only channel 0 is
            // looped, and it is refreshed only when it is the displayed channel; the return value
            // is always 0.
            if (fingerprint == lParam)
                return 0;	// nothing new
            fingerprint = lParam;

            for (int c = 0; c < 1; c++)
            {
                for (int eq = 0; eq < 31; eq++)
                {
                    {
                        if (Channel == c)
                        {
                            SetLevel(c, eq, globaldevicedata.graphicseqarray[Channel, eq].eq.gain);
                            SetBypass(c, eq, globaldevicedata.graphicseqarray[Channel, eq].eq.bypass);
                        }
                    }
                }
                if (Channel == c)
                {
                    SetQuality(globaldevicedata.graphiceq[c].quality);

                    SelectType(globaldevicedata.graphiceq[c].filter);
                }
            }

            return 0;
        }

        private void channel_Click(object sender, RoutedEventArgs e)
        {
            // The radio button's Tag holds the channel number; assigning Channel refreshes the
            // plot and every control.
            int tag = int.Parse((sender as RadioButton).Tag.ToString());

            Channel = tag;
        }

		private void db_Click(object sender, RoutedEventArgs e)
		{
            // The plot uses the 50 dB range whenever the 25 dB button is not checked.
            bodeplot.Show50db = !(bool)rb25db.IsChecked;
		}
		private void magnitudebtn_Click(object sender, RoutedEventArgs e)
		{
            bodeplot.ShowMagnitude = (bool)magnitudebtn.IsChecked;
		}

		/// <summary>
		/// callback from Bodeplot when a point is being highlighted or the gain has changed. Remote has to decide whether to move slider and what to do with new gain value
		/// </summary>
		public int BodeplotNotify(Bodeplot.NotifyInfo ni)
		{
			// HIGHLIGHT colours the filterpoint's slider green on channel 0 or orange on channel
			// 1; other channels keep their style. Clearing the highlight sets it gray.
			switch(ni.ni)
				{
				case Bodeplot.NOFIFYINFO.HIGHLIGHT:
					if(ni.b)
						{
						switch(channel)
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
					return 0;

				case Bodeplot.NOFIFYINFO.FREQGAIN:
					{
					// FREQGAIN reads the new gain from graphiceq[Channel].v[filterpoint], moves
					// the slider silently and sends the gain to the device.
					SetLevel(Channel, ni.filterpoint, globaldevicedata.graphiceq[Channel].v[ni.filterpoint]);
                    fnFloatCommand(globaldevicedata.hdev, CMD.GAIN, 0, ni.filterpoint, globaldevicedata.graphiceq[Channel].v[ni.filterpoint]);
					}
					break;

				case Bodeplot.NOFIFYINFO.QUALITY:
					// QUALITY reads the channel quality, shows it, re-parameterises every band,
					// and rebuilds the curves and polyline before sending the value with band
					// index filterpoint.
					SetQuality(globaldevicedata.graphiceq[Channel].quality);
					for(int i=0;i<31;i++)
						{
						globaldevicedata.graphicseqarray[Channel, i].Parameter(bodeplot.GetSampleRate());
						bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, i);
						}
					bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
					bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
					bodeplot.UpdatePolyLine0(Channel);
					                    fnFloatCommand(globaldevicedata.hdev, CMD.EQQUALITY, 0, ni.filterpoint, globaldevicedata.graphiceq[Channel].quality);
					break;
				}
			return 0;
		}

        /// <summary>
        /// Moves the slider without letting level_ValueChanged act; WPF coerces a value outside the
        /// slider's range to its Minimum or Maximum.
        /// </summary>
        public void SetLevel(int c, int eq, float fval)
        {
            enable_events = false;
            level[eq].Value = (double)fval;
            enable_events = true;
        }

        /// <summary>
        /// Combo indices: S is 0, C is 1, P is 2. graphiceq[].filter and eqfilter.SelectedIndex
        /// both hold these values.
        /// </summary>
        enum FT
        {
            S,  // shelving
            C,  // constant Q
            P   // proportional Q
        }

        /// <summary>
        /// Maps a combo index to a band type: 0 gives PEQ, 2 gives PROPORTIONAL_Q, and 1 or any
        /// other value, e.g. 7, gives CONSTANT_Q. pasteeqbank_Click applies the inverse mapping.
        /// </summary>
        public static FILTERTYPES GetFilterType(byte ft)
        {

            switch ((FT)ft)
            {
                case FT.S: 
                    return FILTERTYPES.PEQ;
                case FT.P: 
                    return FILTERTYPES.PROPORTIONAL_Q;
             }
            return FILTERTYPES.CONSTANT_Q;
         }

        public void SetCaption(String val)
        {
            caption.Content = val;
        }

        public void SelectType(byte ft)
        {
            enable_events = false;
            // enable_events is false here, so eqfilter_SelectionChanged does not call type and
            // nothing is sent.
            eqfilter. SelectedIndex = ft;
            enable_events = true;
        }

        public void SetQuality(float q)
        {
            // Rounds to one decimal and formats with the invariant culture, e.g. 4.26 shows as
            // "4.3". The quality handlers parse the text back with the same culture, so a comma
            // separator from the user's culture never appears.
            float qval = (float)Math.Round(q, 1);
            string sval = qval.ToString("F01", CultureInfo.InvariantCulture);
            quality.Text = sval;
        }

        public void SetBypass(int c, int eq, bool b)
        {
            // Acts only when the state differs; when unchanged, the slider keeps its current
            // style, including a highlight style.
            if (bypass[eq].IsChecked != b)
            {
                enable_events = false;
                bypass[eq].IsChecked = b;
                enable_events = true;

                if(b)
                    level[eq].Style = RedSliderStyle;
                else
                    level[eq].Style = GraySliderStyle;
            }
        }


        /// <summary>
        /// Applies a quality to every band of Channel. It clamps to 3..10 (e.g. 2.7 becomes 3 and
        /// 10.4 becomes 10), stores the value, re-parameterises and redraws, sends EQQUALITY with
        /// band 0, and writes the clamped value back to the text box.
        /// </summary>
        private void q(float q)
        {
            if (q < 3f)
                q = 3f;
            else if (q > 10f)
                q = 10f;

            Math.Log(1000);

            globaldevicedata.graphiceq[Channel].quality = q;
            for (int i = 0; i < 31; i++)
            {
                globaldevicedata.graphicseqarray[Channel,i].eq.quality = q;
                globaldevicedata.graphicseqarray[Channel,i].Parameter(bodeplot.GetSampleRate());
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ ,Channel,i);
            }
            bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ,Channel);
            bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ,Channel);
            bodeplot.UpdatePolyLine0(Channel);
            fnFloatCommand(globaldevicedata.hdev, CMD.EQQUALITY, 0, 0, globaldevicedata.graphiceq[Channel].quality);
            string sval = q.ToString("F01", CultureInfo.InvariantCulture);
            quality.Text = sval;
        }


        /// <summary>
        /// Applies a combo index to every band of Channel, redraws the plot and sends EQTYPE with
        /// band 0. It is reached only from user selections while enable_events is true.
        /// </summary>
        private void type(byte filter)
        {
            FILTERTYPES t = GetFilterType(filter);

            globaldevicedata.graphiceq[Channel].filter = filter;
            for (int i = 0; i < 31; i++)
            {
                globaldevicedata.graphicseqarray[Channel,i].eq.type = t;
                globaldevicedata.graphicseqarray[Channel,i].Parameter(bodeplot.GetSampleRate());
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ ,Channel,i);
            }
            bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ,Channel);
            bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ,Channel);
            bodeplot.UpdatePolyLine0(Channel);
            fnIntCommand(globaldevicedata.hdev, CMD.EQTYPE, 0, 0, globaldevicedata.graphiceq[Channel].filter);
        }

        private void quality_ValueDown(object sender, RoutedEventArgs e)
        {
            float q;
            string qval = quality.Text;
            // The text is parsed with the invariant culture, so it must use a dot separator;
            // thousands separators are also accepted.
            if (Single.TryParse(qval, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out q))
            {
                // Applied through q, so the step is clamped, e.g. "3.0" becomes 2.9 and then 3.
                q -= 0.1f;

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
                // Unparsable text is written back unchanged and nothing is sent to the device.
                quality.Text = qval;
            }
        }

        private void quality_ValueUp(object sender, RoutedEventArgs e)
        {
            float q;
            string qval = quality.Text;
            if (Single.TryParse(qval, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out q))
            {
                // Clamped by q as well, e.g. "9.95" becomes 10.05 and then 10.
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
                quality.Text = qval;
            }
        }


        private void quality_ValueChanged(object sender, RoutedEventArgs e)
        {
            float q;
            string qval = quality.Text;
            // A parsed value goes through q, which clamps, stores and sends it.
            if (Single.TryParse(qval, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out q))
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
                // Text that does not parse is replaced by reapplying the stored quality, which
                // also resends it to the device.
                this.q(globaldevicedata.graphiceq[Channel].quality);
            }
        } 

        private void quality_ValueCancelled(object sender, RoutedEventArgs e)
        {
            // Discards the typed edit by reapplying the stored channel quality through q.
            q(globaldevicedata.graphiceq[Channel].quality);
            for (int i = 0; i < 31; i++)
            {
                globaldevicedata.graphicseqarray[Channel, i].Parameter(bodeplot.GetSampleRate());
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, i);
            }
            bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
        }

        private void bypass_Checked(object sender, RoutedEventArgs e)
        {
            CheckBox chkbox = sender as CheckBox;
            // Tag is the band index 0..30; int.Parse throws if the Tag is missing or not numeric.
            int tag = int.Parse(chkbox.Tag.ToString());
            // Changes made through SetBypass arrive with enable_events false and stop here, so
            // only user clicks reach the device.
            if(enable_events)
            {
                level[tag].Style = RedSliderStyle;
                // The bypass flag is kept in both the channel bit mask and the band parameters;
                // the device receives 1 for bypassed.
                BIT.setonebit(ref globaldevicedata.graphiceq[Channel].bypass, tag, true);
                globaldevicedata.graphicseqarray[Channel, tag].eq.bypass = true;
                globaldevicedata.graphicseqarray[Channel, tag].Parameter(bodeplot.GetSampleRate());
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ ,Channel,tag);
                bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ,Channel);
                bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ,Channel);
                bodeplot.UpdatePolyLine0(Channel);
                fnIntCommand(globaldevicedata.hdev, CMD.BYPASS, 0, tag, Convert.ToInt32(globaldevicedata.graphicseqarray[Channel, tag].eq.bypass));
            }
        }

        private void bypass_Unchecked(object sender, System.Windows.RoutedEventArgs e)
        {
            CheckBox chkbox = sender as CheckBox;
            int tag = int.Parse(chkbox.Tag.ToString());
            if (enable_events)
            {
                level[tag].Style = GraySliderStyle;
                // Mirror of bypass_Checked: both flags are cleared, the curves are recomputed and
                // 0 is sent.
                BIT.setonebit(ref globaldevicedata.graphiceq[Channel].bypass, tag, false);
                globaldevicedata.graphicseqarray[Channel,tag].eq.bypass = false;
                globaldevicedata.graphicseqarray[Channel,tag].Parameter(bodeplot.GetSampleRate());
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ ,Channel,tag);
                bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ,Channel);
                bodeplot.UpdatePolyLine0(Channel);
                fnIntCommand(globaldevicedata.hdev, CMD.BYPASS, 0, tag, Convert.ToInt32(globaldevicedata.graphicseqarray[Channel,tag].eq.bypass));
            }
        }

        private void level_ValueChanged(object sender, RoutedPropertyChangedEventArgs<double> e)
        {
            Slider slider = sender as Slider;
            int tag = int.Parse(slider.Tag.ToString());

            if (enable_events)
            {
                // The slider value becomes the band gain in both v and eq.gain before the band is
                // re-parameterised and the gain is sent.
                globaldevicedata.graphiceq[Channel].v[tag] = globaldevicedata.graphicseqarray[Channel, tag].eq.gain = (float)slider.Value;

                globaldevicedata.graphicseqarray[Channel,tag].Parameter(bodeplot.GetSampleRate());
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ,Channel,tag);
                bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ,Channel); 
                bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ,Channel);
                bodeplot.UpdatePolyLine0(Channel);
                fnFloatCommand(globaldevicedata.hdev, CMD.GAIN, 0, tag, globaldevicedata.graphiceq[Channel].v[tag]);
            }
        }

        private void eqfilter_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Only user selections reach type; SelectType suppresses this path while it sets the
            // index.
            if (enable_events)
                type((byte) eqfilter. SelectedIndex);
        }

        public void BringEQBankToForeground(int c)
        {
            // Points the plot at channel c, then reloads sliders, bypass boxes, quality and filter
            // type from the model.
            bodeplot.ActiveChannel = c;
            UpdateSlidersAndBypass(c);
            SetQuality(globaldevicedata.graphiceq[Channel].quality);
            SelectType(globaldevicedata.graphiceq[Channel].filter);
        }

        public int Channel
        {
            // Every assignment refreshes the controls, even when the value is unchanged.
            set 
            { 
                channel = value;
                BringEQBankToForeground(value);
            }
            get { return channel; }
        }

        public void CopyEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Copying is always allowed.
            e.CanExecute = true;
        }

        public void CopyEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        public void PasteEQFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Paste is enabled only while the clipboard holds data in the "GRAPHICEQFILTERBANK"
            // format that copyeqbank_Click writes.
            e.CanExecute = Clipboard.ContainsData("GRAPHICEQFILTERBANK");
        }

        public void PasteEQFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            // Marks the command handled so it does not route further up the tree.
            e.Handled = true;
        }

        private void pasteeqbank_Click(object sender, RoutedEventArgs e)
        {
            MenuItem item = sender as MenuItem;
            // Tag is the target channel.
            int tag = int.Parse(item.Tag.ToString());

            // Reads Marshal.SizeOf(GRAPHICEQBANK) bytes and rebuilds the struct through an
            // unmanaged buffer, so the layout must match the one copyeqbank_Click wrote.
            MemoryStream mem = (MemoryStream)Clipboard.GetData("GRAPHICEQFILTERBANK");
            GRAPHICEQBANK eqbank = new GRAPHICEQBANK();

            int size = Marshal.SizeOf(eqbank);
            byte[] arr = new byte[size];

            mem.Read(arr, 0, size);

            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.Copy(arr, 0, ptr, size);

            eqbank = (GRAPHICEQBANK)Marshal.PtrToStructure(ptr, typeof(GRAPHICEQBANK));

            Marshal.FreeHGlobal(ptr);
            // The band count is capped at 31, the size of the band tables, e.g. 40 becomes 31. A
            // count of 0 leaves the channel's data untouched and only recomputes its curves.
            if (eqbank.nrofeq > 31)
            {
                eqbank.nrofeq = 31;
            }
            if (eqbank.nrofeq > 0)
            {
                // Channel-wide quality and filter index are taken from the first band; the filter
                // type is mapped back to an FT index.
                globaldevicedata.graphiceq[tag].quality = eqbank.eqs[0].quality;
                globaldevicedata.graphiceq[tag].filter = (byte)(eqbank.eqs[0].type == FILTERTYPES.PEQ ? FT.S : eqbank.eqs[0].type == FILTERTYPES.PROPORTIONAL_Q ? FT.P : FT.C);
                if (Channel == tag)
                {
                    SetQuality(globaldevicedata.graphiceq[tag].quality);
                    SelectType(globaldevicedata.graphiceq[tag].filter);
                }
            }

            // For each band, the parameters are copied, gain is mirrored into v and bypass into
            // the bit mask, and the band is re-parameterised. Controls are updated silently only
            // when tag is the displayed channel.
            for (int i = 0; i < eqbank.nrofeq; i++)
            {
                globaldevicedata.graphicseqarray[tag, i].eq = eqbank.eqs[i];
                globaldevicedata.graphiceq[tag].v[i] = globaldevicedata.graphicseqarray[tag, i].eq.gain;
                BIT.setonebit(ref globaldevicedata.graphiceq[tag].bypass, i, globaldevicedata.graphicseqarray[tag, i].eq.bypass);
                globaldevicedata.graphicseqarray[tag, i].Parameter(bodeplot.GetSampleRate());
                if (Channel == tag)
                {
                    SetLevel(tag, i, globaldevicedata.graphicseqarray[tag, i].eq.gain);
                    SetBypass(tag, i, globaldevicedata.graphicseqarray[tag, i].eq.bypass);
                }
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, tag, i);
            }
            bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, tag);
            bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, tag);
            bodeplot.UpdatePolyLine0(tag);
        }

        /// <summary>
        /// Packs all 31 bands of channel tag into a GRAPHICEQBANK, marshals it to bytes and places
        /// them on the clipboard as a MemoryStream in the custom format.
        /// </summary>
        private void copyeqbank_Click(object sender, RoutedEventArgs e)
        {

            MenuItem item = sender as MenuItem;
            int tag = int.Parse(item.Tag.ToString());
            GRAPHICEQBANK eqbank = new GRAPHICEQBANK();
            eqbank.eqs = new EQPARAMETER[31];
            // The size is taken after eqs is allocated, and the same count of bytes is read back
            // when pasting.
            int size = Marshal.SizeOf(eqbank);
            eqbank.nrofeq = 31;
            for (int i = 0; i < 31; i++)
            {
                eqbank.eqs[i] = globaldevicedata.graphicseqarray[tag, i].eq;
            }

            byte[] arr = new byte[size];
            MemoryStream mem = new MemoryStream(size);

            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(eqbank, ptr, true);
            Marshal.Copy(ptr, arr, 0, size);

            mem.Write(arr, 0, size);
            Clipboard.SetData("GRAPHICEQFILTERBANK", mem);

            Marshal.FreeHGlobal(ptr);
        }

        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Returns early until bodeplot is assigned, because the plot is shared with other
            // views.
            if (bodeplot == null)
                return;
            // When the control is shown, the plot switches to graphic-EQ format and this channel,
            // and the range and magnitude/phase buttons are synced from the plot's state; when
            // hidden, the plot is hidden.
            if ((bool)(e.NewValue))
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
                bodeplot.Visibility = Visibility.Hidden;
        }

        private void level_KeyUp(object sender, KeyEventArgs e)
        {
            // Space resets the band gain to 0, sends it and moves the slider silently.
            if (e.Key == Key.Space)
            {
                Slider slider = sender as Slider;
                int tag = int.Parse(slider.Tag.ToString());
                if (enable_events)
                {
                    globaldevicedata.graphiceq[Channel].v[tag] = globaldevicedata.graphicseqarray[Channel, tag].eq.gain = 0;

                    globaldevicedata.graphicseqarray[Channel, tag].Parameter(bodeplot.GetSampleRate());
                    bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, tag);
                    bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
                    bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
                    bodeplot.UpdatePolyLine0(Channel);
                    fnFloatCommand(globaldevicedata.hdev, CMD.GAIN, 0, tag, globaldevicedata.graphiceq[Channel].v[tag]);
                    SetLevel(Channel, tag, globaldevicedata.graphicseqarray[Channel, tag].eq.gain);
                }
            }
        }

        private void level_MouseWheel(object sender, MouseWheelEventArgs e)
        {
             Slider slider = sender as Slider;
            int tag = int.Parse(slider.Tag.ToString());
            if (enable_events)
            {
                // A positive Delta raises the gain by 1 and any other Delta lowers it by 1, within
                // the slider range; e.g. 11.5 with a Maximum of 12 becomes 12.
                if (e.Delta > 0)
                {
                    globaldevicedata.graphiceq[Channel].v[tag] = (globaldevicedata.graphicseqarray[Channel, tag].eq.gain = (float)Math.Min(globaldevicedata.graphicseqarray[Channel, tag].eq.gain + 1, slider.Maximum));
                }
                else
                {
                    globaldevicedata.graphiceq[Channel].v[tag] = (globaldevicedata.graphicseqarray[Channel, tag].eq.gain = (float)Math.Max(globaldevicedata.graphicseqarray[Channel, tag].eq.gain - 1, slider.Minimum));
                }
                globaldevicedata.graphicseqarray[Channel, tag].Parameter(bodeplot.GetSampleRate());
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, tag);
                bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
                bodeplot.UpdatePolyLine0(Channel);
                fnFloatCommand(globaldevicedata.hdev, CMD.GAIN, 0, tag, globaldevicedata.graphiceq[Channel].v[tag]);
                SetLevel(Channel, tag, globaldevicedata.graphicseqarray[Channel, tag].eq.gain);
            }
        }

        private void eqflat_Click(object sender, RoutedEventArgs e)
        {
            // No is the default button; only Yes continues.
            MessageBoxResult result= MessageBox.Show("All Filter will be reset!\nDo you want to continue?",
                                          "Flatten EQ",
                                          MessageBoxButton.YesNo,
                                          MessageBoxImage.Warning,
                                          MessageBoxResult.No);
            if (result != MessageBoxResult.Yes)
                return;
            for (int i = 0; i < 31; i++)
            {
                // Each of the 31 bands of Channel is zeroed and sent individually; the channel
                // curves and polyline are rebuilt once after the loop.
                globaldevicedata.graphiceq[Channel].v[i] = globaldevicedata.graphicseqarray[Channel, i].eq.gain = 0;

                globaldevicedata.graphicseqarray[Channel, i].Parameter(bodeplot.GetSampleRate());
                bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, Channel, i);
                fnFloatCommand(globaldevicedata.hdev, CMD.GAIN, 0, i, globaldevicedata.graphiceq[Channel].v[i]);
                SetLevel(Channel, i, globaldevicedata.graphicseqarray[Channel, i].eq.gain);
            }
            bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, Channel);
            bodeplot.CalculateFilter00(DATATYPE.GRAPHICEQ, Channel);
            bodeplot.UpdatePolyLine0(Channel);
        }
    }
}
