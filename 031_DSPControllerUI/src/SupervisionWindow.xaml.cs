/*
 * Shows and edits a device's test-generator and pilot-tone settings and two pilot-detect flags,
 * keeping the controls in step with the DEVICE held in globaldevicedata. Values reach the controls
 * two ways: UserControl_IsVisibleChanged copies the cached data when the control becomes visible,
 * and OnTimer reads supervision and device settings from the device and refreshes the same
 * controls. The Set* helpers change controls with enable_events cleared, so the mode and checkbox
 * handlers do not send those changes back. User edits go through handlers that parse the text,
 * clamp it, update the cached structure through ref and re-show it, then send one keyword and
 * value with WriteInt or WriteFloat.
 */
using System;
using System.Windows;
using System.Windows.Controls;

using System.Runtime.InteropServices;
using System.Windows.Threading;



namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for SupervisionWindow
    /// </summary>
    /// 

    public partial class SupervisionWindow : UserControl
    {

        /// <summary>
        /// Holds the device handle, the cached supervision and device settings, and the request
        /// block mr that every write reuses. Fields are read and updated in place through ref, so
        /// the cache tracks what this control last showed or sent. Nothing in this class assigns
        /// it.
        /// </summary>
        public DEVICE globaldevicedata;

        /// <summary>
        /// Gate read only by testgenmode_SelectionChanged and the three checkbox handlers. It is
        /// false while a Set* helper changes a control, so the event that change raises sends
        /// nothing. It starts false, so those handlers send nothing until some Set* helper has run
        /// once.
        /// </summary>
        bool enable_events = false;


        #region helper(s)

        /// <summary>
        /// Reads a frequency from the start of s, such as "440 Hz" or "1,5 kHz", and returns it in
        /// whole Hz. Digits are kept and spaces skipped. The first '.' or ',' becomes the decimal
        /// point, and a 'k' or 'K' ends the number and scales it by 1000. Any other character ends
        /// the scan. It returns false, leaving ival at 0, when nothing parseable was collected.
        /// </summary>
        bool
            GetFreqFromString(ref String s, out int ival)
        {
            const int Unit_Hz = 0;
            const int Unit_kHz = 1;
            int Unit = Unit_Hz;

            int decimal_point_index = -1;

            ival = 0;

            String strval = "";

            foreach (char c in s)
            {
                if ((c >= '0') && (c <= '9'))
                {
                    strval += c;
                }
                else if (((c == '.') || (c == ',')) && (decimal_point_index == -1))
                {
                    // Only the first '.' or ',' is accepted. It is copied into strval as '.'.
                    strval += '.';
                    // Acts only as a flag: any value other than -1 blocks a later separator, which
                    // then falls to the final else and ends the scan, so "1.2.3" yields "1.2".
                    decimal_point_index = 1;
                }

                else if ((c == 'k') || (c == 'K'))
                {
                    // Anything after the k, such as "Hz", is never read.
                    Unit = Unit_kHz;
                    break;
                }
                else if (c == ' ')
                {
                    // gulp up spaces
                }
                else
                {
                    // For example the 'H' of "440 Hz" stops the scan here with strval "440".
                    break; // finished
                }

            }


            float f = 0;
            // Fails for an empty strval, for example text that starts with a letter, so the caller
            // gets false.
            if (float.TryParse(strval,
                System.Globalization.NumberStyles.Float | System.Globalization.NumberStyles.AllowThousands,
                System.Globalization.NumberFormatInfo.InvariantInfo, out f))
            {
                if (Unit == Unit_kHz)
                    f *= 1000;
                // Rounds half up. No minus sign is ever collected, so f is not negative here. For
                // example, "1,5 kHz" gives "1.5", then 1500.0, then 1500.
                ival = (int)(f + 0.5f);
                return true;
            }

            return false;
        }

        /// <summary>
        /// Reads a level such as "-12.5 dBu" from the start of s: digits, '.', ',' and '-' are
        /// kept, spaces skipped, and the first other character ('d' here) ends the scan. The
        /// collected text is parsed with the invariant culture, so '.' is the decimal point. Unlike
        /// GetFreqFromString there is no unit scaling and no rounding. It returns false with fval 0
        /// when nothing parses, for example an empty string or a lone "-".
        /// </summary>
        bool
            GetGainFromString(ref String s, out float fval)
        {
            fval = 0;
            String strval = "";
            foreach (char c in s)
            {
                if (((c >= '0') && (c <= '9')) || (c == '.') || (c == ',') || (c == '-'))
                {
                    strval += c;
                }
                else if (c == ' ')
                {
                    // gulp up spaces
                }
                else
                {
                    break; // finished
                }

            }

            return (float.TryParse(strval,
                System.Globalization.NumberStyles.Float | System.Globalization.NumberStyles.AllowThousands,
                System.Globalization.NumberFormatInfo.InvariantInfo, out fval));
        }


        #endregion

        /// <summary>
        /// Each control array is indexed by the 0-based channel taken from the sender's Tag. The
        /// two-element arrays pair with devicesetting.ic entries.
        /// </summary>
        QuasaRel.UpDownControl[] testgenlevel = new QuasaRel.UpDownControl[2];

        System.Windows.Controls.CheckBox[] testgenenable = new System.Windows.Controls.CheckBox[2];

        System.Windows.Controls.CheckBox[] pilotdetect = new System.Windows.Controls.CheckBox[2];
        System.Windows.Controls.CheckBox[] pilotnotch = new System.Windows.Controls.CheckBox[2];
        QuasaRel.UpDownControl[] pilotthreshold = new QuasaRel.UpDownControl[2];

        /// <summary>
        /// These six-element arrays pair with devicesetting.oc entries 0..5, which are sent as
        /// Ch1..Ch6.
        /// </summary>
        System.Windows.Controls.CheckBox[] pilotenable = new System.Windows.Controls.CheckBox[6];
        QuasaRel.UpDownControl[] pilotlevel = new QuasaRel.UpDownControl[6];
        /// <summary>
        /// Position n of each array gets the control whose name ends in n+1. The handlers depend on
        /// this: Tag is used as the array index and idx+1 as the channel number in keywords.
        /// </summary>
        public SupervisionWindow()
        {
            InitializeComponent();

            testgenlevel[0] = testgenlevel1;
            testgenenable[0] = testgenenable1;

            testgenlevel[1] = testgenlevel2;
            testgenenable[1] = testgenenable2;


            pilotdetect[0] = pilotdetect1;
            pilotnotch[0] = pilotnotch1;

            pilotdetect[1] = pilotdetect2;
            pilotnotch[1] = pilotnotch2;

            pilotthreshold[0] = pilotthreshold1;
            pilotthreshold[1] = pilotthreshold2;

            pilotenable[0] = pilotenable1;
            pilotlevel[0] = pilotlevel1;
            pilotenable[1] = pilotenable2;
            pilotlevel[1] = pilotlevel2;
            pilotenable[2] = pilotenable3;
            pilotlevel[2] = pilotlevel3;
            pilotenable[3] = pilotenable4;
            pilotlevel[3] = pilotlevel4;
            pilotenable[4] = pilotenable5;
            pilotlevel[4] = pilotlevel5;
            pilotenable[5] = pilotenable6;
            pilotlevel[5] = pilotlevel6;

            

        }
         /// <summary>
         /// When the control becomes visible it shows the cached globaldevicedata without reading
         /// the device. Each cached array is null-checked first, so an unfilled cache leaves those
         /// controls unchanged. Becoming hidden does nothing.
         /// </summary>
         void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            bool b = (bool)e.NewValue;
            if (b == true)
            {
                // Bits 0 and 1 of supervision.bits drive the two pilot-detect boxes, the same
                // decoding OnTimer uses.
                if (globaldevicedata.supervision.bits != null)
                {
                    pilotdetect[0].IsChecked = BIT.getonebit(ref globaldevicedata.supervision.bits, 0);
                    pilotdetect[1].IsChecked = BIT.getonebit(ref globaldevicedata.supervision.bits, 1);
                }

                SetTestgenFreq(globaldevicedata.devicesetting.testgen_freq);

                if (globaldevicedata.devicesetting.bits != null)
                {
                    // Only the low two bits of bits[0] form the mode index, matching the mask
                    // testgenmode_SelectionChanged writes with.
                    SetTestgenMode(globaldevicedata.devicesetting.bits[0] & 0x03);
                }

                if (globaldevicedata.devicesetting.ic != null)
                {
                    for (int ch = 0; ch < 2; ch++)
                    {
                        // bits[0] of each ic entry packs test-generator enable in bit 0 and pilot
                        // notch in bit 1; for example 0x03 checks both boxes and 0x02 only the
                        // notch.
                        SetTestgenEnable(ch, globaldevicedata.devicesetting.ic[ch].bits[0] & 1);
                        SetPilottoneNotch(ch, (globaldevicedata.devicesetting.ic[ch].bits[0] >> 1) & 1);


                        SetTestgenLevel(ch, globaldevicedata.devicesetting.ic[ch].testgen_level);
                        SetPilottoneThresh(ch, globaldevicedata.devicesetting.ic[ch].pilot_threshold);
                    }
                }

                if (globaldevicedata.devicesetting.oc != null)
                {
                    for (int ch = 0; ch < 6; ch++)
                    {

                        SetPilottoneLevel(ch, globaldevicedata.devicesetting.oc[ch].pilot_level);
                        // Pilot enable for each oc entry is bit 0 of bits[1].
                        SetPilottoneEnable(ch, globaldevicedata.devicesetting.oc[ch].bits[1] & 1);
                    }

                }

            }


        }

        /// <summary>
        /// Polls the device. It reads supervision, then device settings, into globaldevicedata by
        /// ref, and refreshes the matching controls only when a read returns 1. There are no null
        /// checks here as in the visibility handler; any exception, for example from an unfilled
        /// array, is caught and ends that poll without notice. It always returns 0 and does not use
        /// its parameters.
        /// </summary>
        public int OnTimer(int wParam, int lParam)
        {
            try
            {
                if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.MSUPERVISION, 0, 0, ref globaldevicedata.supervision) == 1)
                {
                    pilotdetect[0].IsChecked = BIT.getonebit(ref globaldevicedata.supervision.bits, 0);
                    pilotdetect[1].IsChecked = BIT.getonebit(ref globaldevicedata.supervision.bits, 1);

                }
                if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.DEVICESETTING, 0, 0, ref globaldevicedata.devicesetting) == 1)
                {

                    // Same decoding as UserControl_IsVisibleChanged. The Set* helpers clear
                    // enable_events, so these refreshes do not make the mode and checkbox handlers
                    // write back to the device.
                    SetTestgenFreq(globaldevicedata.devicesetting.testgen_freq);
                    SetTestgenMode(globaldevicedata.devicesetting.bits[0] & 0x03);
                    for (int ch = 0; ch < 2; ch++)
                    {
                        SetTestgenEnable(ch, globaldevicedata.devicesetting.ic[ch].bits[0] & 1);
                        SetTestgenLevel(ch, globaldevicedata.devicesetting.ic[ch].testgen_level);
                        SetPilottoneThresh(ch, globaldevicedata.devicesetting.ic[ch].pilot_threshold);
                        SetPilottoneNotch(ch, (globaldevicedata.devicesetting.ic[ch].bits[0] >> 1) & 1);
                    }

                    for (int ch = 0; ch < 6; ch++)
                    {
                        SetPilottoneLevel(ch, globaldevicedata.devicesetting.oc[ch].pilot_level);
                        SetPilottoneEnable(ch, globaldevicedata.devicesetting.oc[ch].bits[1] & 1);
                    }

                }

            }
            catch (Exception )
            {
            }
            return 0;
        }

        /// <summary>
        /// Because the gate is off, the resulting testgenmode_SelectionChanged skips its whole
        /// body. It neither sends the mode nor changes testgenfreq's enabled state.
        /// </summary>
        void
            SetTestgenMode(int idx)
        {
            enable_events = false;
            testgenmode.SelectedIndex = idx;
            enable_events = true;
        }

        /// <summary>
        /// Sends one integer setting by keyword. It fills the shared request block
        /// globaldevicedata.mr, stores val as 32 bits at the unmanaged address mr.lParam, and
        /// passes the block as a FUNCTION/MASTEREQ message. Each call overwrites the block, and the
        /// DeviceMessage result is ignored.
        /// </summary>
        void WriteInt(string keyword, int val)
        {
            globaldevicedata.mr.request = REQUESTTYPE.WRITE;
            globaldevicedata.mr.type = MDATATYPE.TYPE_INT;
            globaldevicedata.mr.idc = 0;
            globaldevicedata.mr.pszKeyword = keyword;
            int ival = val;
            // mr.lParam has to point to at least four writable bytes, since Marshal.WriteInt32
            // writes straight to that address.
            System.Runtime.InteropServices.Marshal.WriteInt32(globaldevicedata.mr.lParam, ival);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
        }

        /// <summary>
        /// Works like WriteInt but marks the value TYPE_FLOAT. The float is set into
        /// SingleInt32Union as fval, and its ival is the 32-bit value written at lParam.
        /// </summary>
        void WriteFloat(string keyword, float val)
        {
            globaldevicedata.mr.request = REQUESTTYPE.WRITE;
            globaldevicedata.mr.type = MDATATYPE.TYPE_FLOAT;
            globaldevicedata.mr.idc = 0;
            globaldevicedata.mr.pszKeyword = keyword;
            SingleInt32Union newval = default(SingleInt32Union);
            newval.fval = val;
            System.Runtime.InteropServices.Marshal.WriteInt32(globaldevicedata.mr.lParam, newval.ival);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
        }

        /// <summary>
        /// Acts only on user selections. It sets bits 0-1 of devicesetting.bits[0] to the index and
        /// keeps bits 2-7: for example 0x25 with index 2 gives (0x25 &amp; 0xfc) | 2 = 0x26. It
        /// then sends the index as Testgen.Mode and leaves the frequency box enabled and opaque
        /// only for index 0.
        /// </summary>
        void
            testgenmode_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events && (globaldevicedata.devicesetting.bits != null))
            {

                globaldevicedata.devicesetting.bits[0] = (byte)((globaldevicedata.devicesetting.bits[0] & 0xfc) | (testgenmode.SelectedIndex & 0x03));
                WriteInt("Testgen.Mode", testgenmode.SelectedIndex);

                if (testgenmode.SelectedIndex != 0)
                {
                    testgenfreq.IsEnabled = false;
                    testgenfreq.Opacity = 0.4;

                }
                else
                {
                    testgenfreq.IsEnabled = true;
                    testgenfreq.Opacity = 1;

                }
            }
        }


        void
            SetTestgenEnable(int idx, int enable)
        {
            // Any non-zero enable checks the box. The gate keeps testgenenable_Checked from
            // sending it back.
            enable_events = false;
            testgenenable[idx].IsChecked = (enable == 0) ? false : true;
            enable_events = true;
        }

        /// <summary>
        /// The sender's Tag gives the 0-based channel and is parsed before the gate is checked. A
        /// checked box gives 1; unchecked or a null IsChecked gives 0, since Convert.ToInt32 of a
        /// null object is 0. That value replaces bit 0 of ic[idx].bits[0], keeping the other bits,
        /// and is sent as Ch1.Testgen.Enable or Ch2.Testgen.Enable.
        /// </summary>
        void
            testgenenable_Checked(object sender, RoutedEventArgs e)
        {
            int idx = int.Parse((sender as System.Windows.Controls.CheckBox).Tag.ToString());

            if (enable_events)
            {
                int val = Convert.ToInt32(testgenenable[idx].IsChecked);
                globaldevicedata.devicesetting.ic[idx].bits[0] = (byte)((globaldevicedata.devicesetting.ic[idx].bits[0] & 0xfe) | (val & 0x01));
                WriteInt("Ch" + (idx + 1).ToString() + ".Testgen.Enable", val);

            }
        }


        /// <summary>
        /// Rounds fval to one decimal with Math.Round (default midpoint rounding to even) and
        /// stores the result in the referenced cache field. It shows the value with " dBu": -12.34
        /// becomes -12.3 and "-12.3 dBu". GetGainFromString reads this text back, which the up and
        /// down handlers rely on.
        /// </summary>
        void
            gain(ref QuasaRel.UpDownControl control, ref float parameter, float fval)
        {
            parameter = (float)System.Math.Round(fval, 1);
            String s = parameter.ToString(System.Globalization.NumberFormatInfo.InvariantInfo) + " dBu";

            control.Text = s;
        }
        /// <summary>
        /// Stores fval unrounded in the cache field but shows it rounded to whole Hz, in kHz when
        /// that whole number is a multiple of 1000. For example 2000 shows "2 kHz", 1500 shows
        /// "1500 Hz" and 0 shows "0 kHz". GetFreqFromString reads both forms back.
        /// </summary>
        void freq(ref QuasaRel.UpDownControl control, ref float parameter, float fval)
        {
            // Adding 0.5 before truncating rounds to nearest for non-negative values, so 1999.6
            // becomes 2000 and shows as "2 kHz".
            int ival = (int)(fval + 0.5); // round up
            parameter = fval;

            int unit_j = 0;

            if ((ival % 1000) == 0)
            {
                ival /= 1000;
                unit_j = 1;
            }

            String s = ival.ToString(System.Globalization.NumberFormatInfo.InvariantInfo);

            if (unit_j == 1)
            {
                s += " kHz";
            }
            else
            {
                s += " Hz";
            }


            control.Text = s;
        }

        void
            SetTestgenFreq(float f)
        {

            // Shows a frequency read from the device, and nothing is sent. The testgenfreq
            // handlers do not check enable_events, so this gate does not affect them.
            enable_events = false;
            freq(ref testgenfreq, ref globaldevicedata.devicesetting.testgen_freq, f);
            enable_events = true;
        }

        private void testgenfreq_ValueCancelled(object sender, RoutedEventArgs e)
        {
            // Restores the text from the cached frequency and sends nothing. Passing the field as
            // both target and value leaves it unchanged.
            freq(ref testgenfreq, ref globaldevicedata.devicesetting.testgen_freq, globaldevicedata.devicesetting.testgen_freq);
        }

        /// <summary>
        /// Parses typed text, clamps it to 20..20000 Hz, shows it and sends it as a float under
        /// Testgen.Freq. For example "25k" gives 25000, clamped to 20000, shown as "20 kHz". Text
        /// that does not parse is replaced by the cached value, and nothing is sent.
        /// </summary>
        private void testgenfreq_ValueChanged(object sender, RoutedEventArgs e)
        {
            int ival;

            String s = testgenfreq.Text;

            if (GetFreqFromString(ref s, out ival))
            {
                if (ival < 20)
                {
                    ival = 20;
                }
                else if (ival > 20000)
                {
                    ival = 20000;
                }
                freq(ref testgenfreq, ref globaldevicedata.devicesetting.testgen_freq, ival);
                WriteFloat("Testgen.Freq", ival);

            }
            else
            {
                freq(ref testgenfreq, ref globaldevicedata.devicesetting.testgen_freq, globaldevicedata.devicesetting.testgen_freq);
            }

        }

        /// <summary>
        /// Steps by 1000 from a whole-kHz value and by 1 otherwise, then clamps. For example 1000
        /// goes to 2000 ("2 kHz"), 1500 to 1501, and 20000 to 21000, clamped to 20000.
        /// </summary>
        private void testgenfreq_ValueUp(object sender, RoutedEventArgs e)
        {
            int ival;

            String s = testgenfreq.Text;

            if (GetFreqFromString(ref s, out ival))
            {
                if ((ival % 1000) == 0)
                {
                    ival += 1000;
                }
                else
                {
                    ival += 1;
                }
                if (ival < 20)
                {
                    ival = 20;
                }
                else if (ival > 20000)
                {
                    ival = 20000;
                }
                freq(ref testgenfreq, ref globaldevicedata.devicesetting.testgen_freq, ival);
                WriteFloat("Testgen.Freq", ival);
            }
            else
            {
                freq(ref testgenfreq, ref globaldevicedata.devicesetting.testgen_freq, globaldevicedata.devicesetting.testgen_freq);
            }
        }

        /// <summary>
        /// Steps down by 1000 only from a whole-kHz value above 1000, otherwise by 1. For example
        /// 2000 goes to 1000, and 1000 to 999 (shown in Hz) instead of 0, which would clamp to 20.
        /// 20 goes to 19, clamped back to 20.
        /// </summary>
        private void testgenfreq_ValueDown(object sender, RoutedEventArgs e)
        {
            int ival;

            String s = testgenfreq.Text;

            if (GetFreqFromString(ref s, out ival))
            {
                if (((ival % 1000) == 0) && (ival > 1000))
                {
                    ival -= 1000;
                }
                else
                {
                    ival -= 1;
                }
                if (ival < 20)
                {
                    ival = 20;
                }
                else if (ival > 20000)
                {
                    ival = 20000;
                }
                freq(ref testgenfreq, ref globaldevicedata.devicesetting.testgen_freq, ival);
                WriteFloat("Testgen.Freq", ival);
            }
            else
            {
                freq(ref testgenfreq, ref globaldevicedata.devicesetting.testgen_freq, globaldevicedata.devicesetting.testgen_freq);
            }


        }




        void
            SetTestgenLevel(int idx, float f)
        {
            // Shows a level read from the device, and gain rounds the cached ic[idx].testgen_level
            // to one decimal. Nothing is sent.
            enable_events = false;
            gain(ref testgenlevel[idx], ref globaldevicedata.devicesetting.ic[idx].testgen_level, f);
            enable_events = true;
        }

        /// <summary>
        /// Tag gives the channel; this restores the text from the cached level without sending.
        /// </summary>
        private void testgenlevel_ValueCancelled(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;
            int idx = int.Parse(control.Tag.ToString());
            gain(ref control, ref globaldevicedata.devicesetting.ic[idx].testgen_level, globaldevicedata.devicesetting.ic[idx].testgen_level);
        }

        /// <summary>
        /// Clamps typed text to -80..0 dBu, so "-95" gives -80 and "3 dBu" gives 0, then sends it
        /// as Ch1.Testgen.Level or Ch2.Testgen.Level. The text is read through testgenlevel[idx],
        /// so Tag must match the sender's array position.
        /// </summary>
        void
                testgenlevel_ValueChanged(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;

            int idx = int.Parse(control.Tag.ToString());
            float f;
            String s = testgenlevel[idx].Text;


            if (GetGainFromString(ref s, out f))
            {
                if (f < -80)
                {
                    f = -80;
                }
                else if (f > 0)
                {
                    f = 0;
                }
                gain(ref testgenlevel[idx], ref globaldevicedata.devicesetting.ic[idx].testgen_level, f);
                WriteFloat("Ch" + (idx + 1).ToString() + ".Testgen.Level", f);
            }
            else
            {
                gain(ref control, ref globaldevicedata.devicesetting.ic[idx].testgen_level, globaldevicedata.devicesetting.ic[idx].testgen_level);
            }

        }

        /// <summary>
        /// Adds 0.1 to the value parsed from the box, not the cached field, so unsent typing is
        /// included. It then clamps to -80..0: "0.0 dBu" goes to 0.1, clamped to 0.
        /// </summary>
        void
            testgenlevel_ValueUp(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;

            int idx = int.Parse(control.Tag.ToString());
            float f;
            String s = testgenlevel[idx].Text;

            if (GetGainFromString(ref s, out f))
            {
                f += 0.1f;
                if (f < -80)
                {
                    f = -80;
                }
                else if (f > 0)
                {
                    f = 0;
                }
                gain(ref control, ref globaldevicedata.devicesetting.ic[idx].testgen_level, f);
                WriteFloat("Ch" + (idx + 1).ToString() + ".Testgen.Level", f);
            }
            else
            {
                gain(ref control, ref globaldevicedata.devicesetting.ic[idx].testgen_level, globaldevicedata.devicesetting.ic[idx].testgen_level);
            }

        }
        /// <summary>
        /// Subtracts 0.1 and clamps to -80..0; for example "-80.0 dBu" goes to -80.1, clamped to
        /// -80.
        /// </summary>
        void
            testgenlevel_ValueDown(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;

            int idx =  int.Parse(control.Tag.ToString());
            float f;
            String s = testgenlevel[idx].Text;

            if (GetGainFromString(ref s, out f))
            {
                f -= 0.1f;
                if (f < -80)
                {
                    f = -80;
                }
                else if (f > 0)
                {
                    f = 0;
                }
                gain(ref control, ref globaldevicedata.devicesetting.ic[idx].testgen_level, f);
                WriteFloat("Ch" + (idx + 1).ToString() + ".Testgen.Level", f);
            }
            else
            {
                gain(ref control, ref globaldevicedata.devicesetting.ic[idx].testgen_level, globaldevicedata.devicesetting.ic[idx].testgen_level);
            }

        }



        // pilot notch
        void
            SetPilottoneNotch(int idx, int enable)
        {
            // Callers pass bit 1 already shifted down to 0 or 1; any non-zero value checks the
            // box.
            enable_events = false;
            pilotnotch[idx].IsChecked = (enable == 0) ? false : true;
            enable_events = true;
        }

        /// <summary>
        /// val is 0 or 2, the checked state moved into bit 1. It replaces bit 1 of ic[idx].bits[0],
        /// keeping the rest, and that same 0 or 2 is sent as Ch{idx+1}.PilotTone.NotchFilterEnable.
        /// </summary>
        void
            pilotnotch_Checked(object sender, RoutedEventArgs e)
        {
            int idx =  int.Parse((sender as System.Windows.Controls.CheckBox).Tag.ToString());

            if (enable_events)
            {
                int val = Convert.ToInt32(pilotnotch[idx].IsChecked) << 1;
                globaldevicedata.devicesetting.ic[idx].bits[0] = (byte)((globaldevicedata.devicesetting.ic[idx].bits[0] & 0xfd) | (val & 0x02));
                WriteInt("Ch" + (idx + 1).ToString() + ".PilotTone.NotchFilterEnable", val);

            }
        }

        // pilot enable
        void
            SetPilottoneEnable(int idx, int enable)
        {
            // Any non-zero enable checks the box; the gate keeps pilotenable_Checked from sending
            // it.
            enable_events = false;
            pilotenable[idx].IsChecked = (enable == 0) ? false : true;
            enable_events = true;
        }

        /// <summary>
        /// Tag gives the output channel 0..5. The 0 or 1 state replaces bit 0 of oc[idx].bits[1]
        /// and is sent as Ch1..Ch6.PilotTone.Enable.
        /// </summary>
        void
            pilotenable_Checked(object sender, RoutedEventArgs e)
        {
            int idx =  int.Parse((sender as System.Windows.Controls.CheckBox).Tag.ToString());

            if (enable_events)
            {
                int val = Convert.ToInt32(pilotenable[idx].IsChecked);
                globaldevicedata.devicesetting.oc[idx].bits[1] = (byte)((globaldevicedata.devicesetting.oc[idx].bits[1] & 0xfe) | (val & 0x01));
                WriteInt("Ch" + (idx + 1).ToString() + ".PilotTone.Enable", val);

            }
        }

        // pilot thresh
        void
            SetPilottoneThresh(int idx, float f)
        {
            // Shows a threshold read from the device, and gain rounds the cached
            // ic[idx].pilot_threshold to one decimal. Nothing is sent.
            enable_events = false;
            gain(ref pilotthreshold[idx], ref globaldevicedata.devicesetting.ic[idx].pilot_threshold, f);
            enable_events = true;
        }

        /// <summary>
        /// Restores the threshold text from the cache without sending.
        /// </summary>
        private void pilotthresh_ValueCancelled(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;
            int idx = int.Parse(control.Tag.ToString());
            gain(ref control, ref globaldevicedata.devicesetting.ic[idx].pilot_threshold, globaldevicedata.devicesetting.ic[idx].pilot_threshold);
        }

        /// <summary>
        /// Threshold range is -80..12 dBu, wider upward than the test-generator level. For example
        /// "15" gives 12, which is sent as Ch{idx+1}.PilotTone.Threshold.
        /// </summary>
        void
                pilotthresh_ValueChanged(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;

            int idx = int.Parse(control.Tag.ToString());
            float f;
            String s = pilotthreshold[idx].Text;


            if (GetGainFromString(ref s, out f))
            {
                if (f < -80)
                {
                    f = -80;
                }
                else if (f > 12)
                {
                    f = 12;
                }
                gain(ref control, ref globaldevicedata.devicesetting.ic[idx].pilot_threshold, f);
                WriteFloat("Ch" + (idx + 1).ToString() + ".PilotTone.Threshold", f);
            }
            else
            {
                gain(ref control, ref globaldevicedata.devicesetting.ic[idx].pilot_threshold, globaldevicedata.devicesetting.ic[idx].pilot_threshold);
            }

        }

        /// <summary>
        /// Adds 0.1 to the shown value and clamps to -80..12; for example "12.0 dBu" goes to 12.1,
        /// clamped to 12.
        /// </summary>
        void
            pilotthresh_ValueUp(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;

            int idx = int.Parse(control.Tag.ToString());
            float f;
            String s = pilotthreshold[idx].Text;

            if (GetGainFromString(ref s, out f))
            {
                f += 0.1f;
                if (f < -80)
                {
                    f = -80;
                }
                else if (f > 12)
                {
                    f = 12;
                }
                gain(ref control, ref globaldevicedata.devicesetting.ic[idx].pilot_threshold, f);
                WriteFloat("Ch" + (idx + 1).ToString() + ".PilotTone.Threshold", f);
            }
            else
            {
                gain(ref control, ref globaldevicedata.devicesetting.ic[idx].pilot_threshold, globaldevicedata.devicesetting.ic[idx].pilot_threshold);
            }

        }
        /// <summary>
        /// Subtracts 0.1 and clamps to -80..12; for example "-80.0 dBu" goes to -80.1, clamped to
        /// -80.
        /// </summary>
        void
            pilotthresh_ValueDown(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;

            int idx = int.Parse(control.Tag.ToString());
            float f;
            String s = pilotthreshold[idx].Text;

            if (GetGainFromString(ref s, out f))
            {
                f -= 0.1f;
                if (f < -80)
                {
                    f = -80;
                }
                else if (f > 12)
                {
                    f = 12;
                }
                gain(ref control, ref globaldevicedata.devicesetting.ic[idx].pilot_threshold, f);
                WriteFloat("Ch" + (idx + 1).ToString() + ".PilotTone.Threshold", f);
            }
            else
            {
                gain(ref control, ref globaldevicedata.devicesetting.ic[idx].pilot_threshold, globaldevicedata.devicesetting.ic[idx].pilot_threshold);
            }

        }


        // pilot gain
        void
            SetPilottoneLevel(int idx, float f)
        {
            // Shows an output pilot level read from the device, and gain rounds the cached
            // oc[idx].pilot_level. Nothing is sent.
            enable_events = false;
            gain(ref pilotlevel[idx], ref globaldevicedata.devicesetting.oc[idx].pilot_level, f);
            enable_events = true;
        }

        /// <summary>
        /// Restores the pilot level text from the cache without sending.
        /// </summary>
        private void pilotlevel_ValueCancelled(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;
            int idx = int.Parse(control.Tag.ToString());
            gain(ref control, ref globaldevicedata.devicesetting.oc[idx].pilot_level, globaldevicedata.devicesetting.oc[idx].pilot_level);
        }

        /// <summary>
        /// Pilot level range is -128..0 dBu and is sent under the keyword PilotTone.Gain. For
        /// example "-130" gives -128 and "2" gives 0.
        /// </summary>
        void
                pilotlevel_ValueChanged(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;

            int idx = int.Parse(control.Tag.ToString());
            float f;
            String s = pilotlevel[idx].Text;


            if (GetGainFromString(ref s, out f))
            {
                if (f < -128)
                {
                    f = -128;
                }
                else if (f > 0)
                {
                    f = 0;
                }
                gain(ref control, ref globaldevicedata.devicesetting.oc[idx].pilot_level, f);
                WriteFloat("Ch" + (idx + 1).ToString() + ".PilotTone.Gain", f);
            }
            else
            {
                gain(ref control, ref globaldevicedata.devicesetting.oc[idx].pilot_level, globaldevicedata.devicesetting.oc[idx].pilot_level);
            }

        }

        /// <summary>
        /// Adds 0.1 and clamps to -128..0; for example "-0.0 dBu" goes to 0.1, clamped to 0.
        /// </summary>
        void
            pilotlevel_ValueUp(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;

            int idx = int.Parse(control.Tag.ToString());
            float f;
            String s = pilotlevel[idx].Text;

            if (GetGainFromString(ref s, out f))
            {
                f += 0.1f;
                if (f < -128)
                {
                    f = -128;
                }
                else if (f > 0)
                {
                    f = 0;
                }
                gain(ref control, ref globaldevicedata.devicesetting.oc[idx].pilot_level, f);
                WriteFloat("Ch" + (idx + 1).ToString() + ".PilotTone.Gain", f);
            }
            else
            {
                gain(ref control, ref globaldevicedata.devicesetting.oc[idx].pilot_level, globaldevicedata.devicesetting.oc[idx].pilot_level);
            }

        }
        /// <summary>
        /// Subtracts 0.1 and clamps to -128..0; for example "-128.0 dBu" goes to -128.1, clamped to
        /// -128.
        /// </summary>
        void
            pilotlevel_ValueDown(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;

            int idx = int.Parse(control.Tag.ToString());
            float f;
            String s = pilotlevel[idx].Text;

            if (GetGainFromString(ref s, out f))
            {
                f -= 0.1f;
                if (f < -128)
                {
                    f = -128;
                }
                else if (f > 0)
                {
                    f = 0;
                }
                gain(ref control, ref globaldevicedata.devicesetting.oc[idx].pilot_level, f);
                WriteFloat("Ch" + (idx + 1).ToString() + ".PilotTone.Gain", f);
            }
            else
            {
                gain(ref control, ref globaldevicedata.devicesetting.oc[idx].pilot_level, globaldevicedata.devicesetting.oc[idx].pilot_level);
            }

        }


    }
}
