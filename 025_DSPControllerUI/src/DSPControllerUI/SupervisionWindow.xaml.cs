/*
 * Backs a WPF panel that supervises a two-channel amplifier: live status LEDs, per-channel detect
 * and logging switches, general-purpose I/O, a test generator and a thermal headroom threshold.
 * All state lives in the shared globaldevicedata object. The Set... methods copy that state into
 * the controls with enable_events cleared, so the selection handlers do not send the values
 * straight back. The event handlers parse the edited text, clamp it and write it into
 * globaldevicedata; when hdev is non-zero they also push the affected structure to the native
 * library through fnPtrCommand. Test generator changes go through the single testgen struct, which
 * UpdateTestgenStruct refills for each channel before each TESTGEN command.
 */
using System;
using System.IO.Pipes;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using QuasaRel;

namespace DSPControllerUI
{
    public partial class SupervisionWindow : UserControl
    {
        /// <summary>
        /// Overloads of one native entry point that differ only in which structure they pass by
        /// reference. Callers pair each structure with its CMD value (SUPERVISION, DEVICESETTING,
        /// TESTGEN, CLRSTATEFLAGS) and pass the channel number in c.
        /// </summary>
        [DllImport("RCM28RemoteAmpsUI")]
        private static extern
        int fnPtrCommand( Int64 h, CMD cmd, int c, int idx, ref MSUPERVISIONDLGDATA sv );
        [DllImport("RCM28RemoteAmpsUI")]
        private static extern
        int fnPtrCommand( Int64 h, CMD cmd, int c, int idx, ref DEVICESETTING ds );
        [DllImport("RCM28RemoteAmpsUI")]
        private static extern
        int fnPtrCommand( Int64 h, CMD cmd, int c, int idx, ref MTESTGENDLGDATA ds );
        [DllImport("RCM28RemoteAmpsUI")]
        private static extern
        int fnIntCommand( Int64 h, CMD cmd, int c, int idx, int v );
        [DllImport("RCM28RemoteAmpsUI")]
        private static extern
        int fnFloatCommand( Int64 h, CMD cmd, int c, int idx, float v );

        /// <summary>
        /// Shared device model that every refresh method reads and every handler writes. Handlers
        /// dereference it without a null check, so it must be assigned before the user can act;
        /// Loaded fills the controls only if it is already set. A zero hdev means no device handle
        /// is open, and edits then change only this model.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Parses a frequency such as "1 kHz", "1500 Hz" or "2,5k". Digits are kept and the first
        /// '.' or ',' becomes a decimal point. Spaces are skipped. A 'k' or 'K' multiplies by 1000
        /// and ends the scan, and any other character ends it too. "2,5k" gives 2500, while "-5"
        /// stops at once and fails because nothing was collected.
        /// </summary>
        bool GetFreqFromString(ref string s, out int ival)
        {
           // ival is 0 whenever false is returned.
           ival = 0;
           int kilo = 0;
           int point = 0;
           char c;
           string sf = "";

           foreach (char ch in s)
           {
              c = ch;
              if (c >= '0' && c <= '9')
              {
                 sf += c;
              }
              else if ((c == '.' || c == ','))
              {
                 // Only the first separator is accepted; a second one ends the number, so "1.2.3"
                 // is read as 1.2.
                 if (point == 0)
                 {
                    point = 1;
                    sf += '.';
                    continue;
                 }
                 break;
              }
              else if (c == 'k' || c == 'K')
              {
                 kilo = 1;
                 break;
              }
              else if (c != ' ')
              {
                 break;
              }
           }
           float f = 0;
           // Invariant culture is used because commas were already turned into '.', so the result
           // does not depend on the machine's decimal separator. An empty string or a lone "."
           // makes TryParse fail.
           if (float.TryParse(sf, NumberStyles.AllowLeadingWhite |  NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out f))
           {
              if (kilo == 1) f *= 1000f;
              // Adds 0.5 before truncating to round to the nearest hertz: 999.6 becomes 1000, and
              // "1.5k" becomes 1500.
              ival = (int)(f + 0.5f);
              return true;
           }
           return false;
        }
        /// <summary>
        /// Parses a level or temperature. Digits, '.', ',', '+' and '-' are collected and spaces
        /// are skipped, so "-12 dBu" gives -12. Commas are collected as '.', so they are read as a
        /// decimal point, as in the frequency box.
        /// </summary>
        bool GetFloatFromString(ref string s, out float fval)
        {
           fval = 0;
           string sf = "";
           char c;

           foreach (char ch in s)
           {
              c = ch;
              // Signs are collected wherever they appear, so "1-2" collects "1-2", which TryParse
              // rejects, and false is returned.
              if (c >= '0' && c <= '9' || c == '.' || c == ',' || c == '-' || c == '+')
              {
                 sf += c == ',' ? '.' : c;
              }
              else if (c != ' ')
              {
                 break;
              }
           }
           // AllowThousands is set, but every ',' has already become '.', so "1,000" is read as
           // 1.0 rather than one thousand.
           if (float.TryParse(sf, NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out fval))
              return true;
           return false;
        }
        /// <summary>
        /// LED check boxes for the two GPI inputs, filled in the constructor;
        /// SetConfigurationParameter writes them through this array.
        /// </summary>
        CheckBox[] gpileds = new CheckBox[2];
        /// <summary>
        /// Single TESTGEN payload shared by both channels. UpdateTestgenStruct overwrites it for
        /// one channel, so each send must follow its own update before the other channel is
        /// updated.
        /// </summary>
        MTESTGENDLGDATA testgen = new MTESTGENDLGDATA();
        /// <summary>
        /// Bit positions in the device state and detect byte arrays, as passed to BIT.getonebit and
        /// BIT.setonebit.
        /// </summary>
        private enum DEVICEFLAGS
        {
           STFLG_AMP_DV_COLLECT = 4,
           STFLG_AMP_DV_GLOBAL = 5,
           STFLG_AMP_DV_ERRDISP = 17
        };
        /// <summary>
        /// Bit position of the pilot-fail flag in each input's state and detect flags.
        /// </summary>
        private enum INPUTFLAGS
        {
           STFLG_AMP_IC_PILOTFAIL = 0
        };
        /// <summary>
        /// Bit positions in each output's state flags. The refresh methods and detect_Click use the
        /// same positions for the live readings and for the detect masks.
        /// </summary>
        private enum OUTPUTFLAGS
        {
           STFLG_AMP_OC_AMPFAIL = 5,
           STFLG_AMP_OC_GAINRED = 8,
           STFLG_AMP_OC_Z_MIN = 12,
           STFLG_AMP_OC_Z_MAX = 13,
           STFLG_AMP_OC_PILOTFAIL = 14,
           STFLG_AMP_OC_THRM_HDRM = 16
        };
        /// <summary>
        /// Payload for CLRSTATEFLAGS. The constructor allocates its arrays, and clear_Click sets
        /// bits in it before sending.
        /// </summary>
        MSUPERVISIONDLGDATA clrflags = new MSUPERVISIONDLGDATA();
        /// <summary>
        /// Upper clamp for the thermal headroom box in degrees; the lower clamp is 0.
        /// </summary>
        float MAX_HEADROOM = 30f;
        /// <summary>
        /// Upper clamp in dBu for test generator levels; the lower clamp, -60 dBu, is written
        /// inline in the handlers.
        /// </summary>
        float MAX_TESTGENLEVEL = 10f;
        /// <summary>
        /// Voltage clamp matching MAX_TESTGENLEVEL: a_DBu2V(10) is 0.775 times 10 to the power 0.5,
        /// about 2.4507 V. If MAX_TESTGENLEVEL changes, this must change with it, or the volts and
        /// dBu boxes accept different ranges.
        /// </summary>
        float MAX_TESTGENLEVELINV = 2.4507f;

        /// <summary>
        /// False while code is setting controls, so testgentype_SelectionChanged,
        /// testgenmode_SelectionChanged and testgenenable_Click ignore those changes. It starts
        /// false, and Loaded sets it true after the first refresh.
        /// </summary>
        bool enable_events;
        /// <summary>
        /// Per-channel control arrays. Index 0 holds the first or 'a' control and index 1 the
        /// second or 'b', so handlers can pick a control by the channel number parsed from a Tag.
        /// </summary>
        UpDownControl[] testgenlevel = new UpDownControl[2];
        UpDownControl[] testgenlevelinV = new UpDownControl[2];
        ToggleButton[] testgenenable = new ToggleButton[2];
        ToggleButton[] pilotenable = new ToggleButton[2];
        CheckBox[] inputpilotdetectled = new CheckBox[2];
        CheckBox[] inputpilotdetectdetect = new CheckBox[2];
        CheckBox[] inputpilotdetectlogging = new CheckBox[2];
        CheckBox[] protectled = new CheckBox[2];
        CheckBox[] protectdetect = new CheckBox[2];
        CheckBox[] protectlogging = new CheckBox[2];
        CheckBox[] muteled = new CheckBox[2];
        CheckBox[] mutedetect = new CheckBox[2];
        CheckBox[] mutelogging = new CheckBox[2];
        CheckBox[] shortedled = new CheckBox[2];
        CheckBox[] shorteddetect = new CheckBox[2];
        CheckBox[] shortedlogging = new CheckBox[2];
        CheckBox[] openled = new CheckBox[2];
        CheckBox[] opendetect = new CheckBox[2];
        CheckBox[] openlogging = new CheckBox[2];
        CheckBox[] outputpilotdetectled = new CheckBox[2];
        CheckBox[] outputpilotdetectdetect = new CheckBox[2];
        CheckBox[] outputpilotdetectlogging = new CheckBox[2];
        Label[] gpilabel = new Label[2];

        /// <summary>
        /// Allocates the CLRSTATEFLAGS arrays and maps the named XAML controls into the per-channel
        /// arrays; this mapping decides which control each channel index drives.
        /// </summary>
        public SupervisionWindow()
        {
            InitializeComponent();

            unsafe
            {
               // The arrays must exist before clear_Click calls BIT.setonebit on devicedetect and
               // hands the struct to the native call.
               clrflags.devicedetect = new byte[3];
               clrflags.logging = new byte[3];
               clrflags.inputdetect = new INPUTSTATEFLAGS[2];
               clrflags.outputdetect = new OUTPUTSTATEFLAGS[2];
            }
            testgenlevel[0] = testgenlevel1;
            testgenlevelinV[0] = testgenlevelinV1;
            testgenenable[0] = testgenenable1;

            testgenlevel[1] = testgenlevel2;
            testgenlevelinV[1] = testgenlevelinV2;
            testgenenable[1] = testgenenable2;

            pilotenable[0] = pilotenable1;
            pilotenable[1] = pilotenable2;

            gpileds[0] = gpi1;
            gpileds[1] = gpi2;

            inputpilotdetectled[0] = inputpilotdetectaled;
            inputpilotdetectled[1] = inputpilotdetectbled;
            inputpilotdetectdetect[0] = inputpilotdetectadetect;
            inputpilotdetectdetect[1] = inputpilotdetectbdetect;
            inputpilotdetectlogging[0] = inputpilotdetectalogging;
            inputpilotdetectlogging[1] = inputpilotdetectblogging;

            protectled[0] = protectaled;
            protectled[1] = protectbled;
            protectdetect[0] = protectadetect;
            protectdetect[1] = protectbdetect;
            protectlogging[0] = protectalogging;
            protectlogging[1] = protectblogging;

            muteled[0] = mutealed;
            muteled[1] = mutebled;
            mutedetect[0] = muteadetect;
            mutedetect[1] = mutebdetect;
            mutelogging[0] = mutealogging;
            mutelogging[1] = muteblogging;

            shortedled[0] = shortedaled;
            shortedled[1] = shortedbled;
            shorteddetect[0] = shortedadetect;
            shorteddetect[1] = shortedbdetect;
            shortedlogging[0] = shortedalogging;
            shortedlogging[1] = shortedblogging;

            openled[0] = openaled;
            openled[1] = openbled;
            opendetect[0] = openadetect;
            opendetect[1] = openbdetect;
            openlogging[0] = openalogging;
            openlogging[1] = openblogging;

            outputpilotdetectled[0] = outputpilotdetectaled;
            outputpilotdetectled[1] = outputpilotdetectbled;
            outputpilotdetectdetect[0] = outputpilotdetectadetect;
            outputpilotdetectdetect[1] = outputpilotdetectbdetect;
            outputpilotdetectlogging[0] = outputpilotdetectalogging;
            outputpilotdetectlogging[1] = outputpilotdetectblogging;
        }

        /// <summary>
        /// Fills every control from globaldevicedata if it is already assigned, then turns on
        /// enable_events. Until this runs, selection and generator-enable events are ignored.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            if (globaldevicedata != null)
            {
               SetSupervisionParameter();
            }
            enable_events = true;
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
        }

        /// <summary>
        /// Copies one channel's test generator settings into the shared testgen struct. Frequency,
        /// type and mode are device-wide, while level and enable come from channel c. For example,
        /// devicebits 0b0110 gives type 2 and mode 1; enable is bit 1 of the channel's mask,
        /// because bit 0 is the pilot tone.
        /// </summary>
        void UpdateTestgenStruct(int c)
        {
           unsafe
           {
              this.testgen.freq = globaldevicedata.devicesetting.testgen_frequ;
              this.testgen.type = globaldevicedata.devicesetting.devicebits & 3;
              this.testgen.mode = (globaldevicedata.devicesetting.devicebits >> 2) & 3;
              this.testgen.gain = globaldevicedata.devicesetting.oc[c].testgen_level;
              this.testgen.enable = (globaldevicedata.devicesetting.oc[c].pilot_testgen_dcms_rx_mask >> 1) & 1;
           }
        }

        /// <summary>
        /// When the device is online, shows the GPI inputs and the GPO outputs. Each GPO indicator
        /// is red when its reading bit is set and blue otherwise, and the two GPO toggles read bits
        /// 31 and 30 of gposwtch, the bits that gpo_Click sets for tags 0 and 1. Offline, only the
        /// GPI LEDs are restyled, and the other controls keep their last values.
        /// </summary>
        void SetGPIO()
        {
           unsafe
           {
              // A null model takes the offline branch here as well.
              if (globaldevicedata != null && globaldevicedata.supervision.online != 0)
              {
                 gpi1.Style = gpi2.Style = (Style)FindResource("RedGreenLedCheckBoxStyle");
                 gpi1.IsChecked = BIT.getonebit(ref globaldevicedata.supermeter_reading.device.gpi, 0);
                 gpi2.IsChecked = BIT.getonebit(ref globaldevicedata.supermeter_reading.device.gpi, 1);
                 rgpo1.Fill = BIT.getonebit(ref globaldevicedata.supermeter_reading.device.gpo, 0) ? new SolidColorBrush(Colors.Red) : new SolidColorBrush(Colors.Blue);
                 rgpo2.Fill = BIT.getonebit(ref globaldevicedata.supermeter_reading.device.gpo, 1) ? new SolidColorBrush(Colors.Red) : new SolidColorBrush(Colors.Blue);
                 gpo1.IsChecked = (globaldevicedata.supervision.gposwtch & 0x80000000) == 0 ? false : true;
                 gpo2.IsChecked = (globaldevicedata.supervision.gposwtch & 0x40000000) == 0 ? false : true;
              }
              else
              {
                 gpi1.Style = (Style)FindResource("OfflineLedCheckBoxStyle");
                 gpi2.Style = (Style)FindResource("OfflineLedCheckBoxStyle");
              }
           }
        }
        /// <summary>
        /// Live device LEDs. The thermal LED lights if either output reports the thermal headroom
        /// flag (bit 16), and the fault LED follows the device's error-display flag (bit 17). The
        /// checked state is set whether or not the device is online; being online changes only the
        /// style.
        /// </summary>
        void SetDeviceFlags(ref byte[] flags, ref byte[] detect)
        {
            unsafe
            {
                if (globaldevicedata.supervision.online != 0)
                {
                    faultled.Style = thrmwrgled.Style = (Style)FindResource("RedGreenLedCheckBoxStyle");
                    thrmwrgled.Style = thrmwrgled.Style = (Style)FindResource("RedGreenLedCheckBoxStyle");
                }
                else
                {
                    faultled.Style = thrmwrgled.Style = (Style)FindResource("OfflineLedCheckBoxStyle");
                }
                thrmwrgled.IsChecked = (BIT.getonebit(ref globaldevicedata.supermeter_reading.output[0].stateflags, (int)OUTPUTFLAGS.STFLG_AMP_OC_THRM_HDRM) || BIT.getonebit(ref globaldevicedata.supermeter_reading.output[1].stateflags, (int)OUTPUTFLAGS.STFLG_AMP_OC_THRM_HDRM)) ? true : false;
                faultled.IsChecked = BIT.getonebit(ref globaldevicedata.supermeter_reading.device.stateflag, (int)DEVICEFLAGS.STFLG_AMP_DV_ERRDISP);
            }
        }
        /// <summary>
        /// Configuration counterpart of SetDeviceFlags, called from SetSupervisionParameter;
        /// besides the LEDs it shows the fault and thermal detect and logging switches. Thermal
        /// detect shows as on if either output has it set, and thermal logging if logging bit 9 or
        /// bit 16 is set. Tag 1 in detect_Click and in logging_Click always changes both channels
        /// together.
        /// </summary>
        void SetDeviceConfigFlags(ref byte[] flags, ref byte[] detect)
        {
           unsafe
           {
              thrmwrgled.IsChecked = (BIT.getonebit(ref globaldevicedata.supermeter_reading.output[0].stateflags, (int)OUTPUTFLAGS.STFLG_AMP_OC_THRM_HDRM) || BIT.getonebit(ref globaldevicedata.supermeter_reading.output[1].stateflags, (int)OUTPUTFLAGS.STFLG_AMP_OC_THRM_HDRM)) ? true : false;
              faultled.IsChecked = BIT.getonebit(ref globaldevicedata.supermeter_reading.device.stateflag, (int)DEVICEFLAGS.STFLG_AMP_DV_ERRDISP);

              // Fault detect reads the detect array passed in, which the caller supplies as
              // supervision.devicedetect.
              faultdetect.IsChecked = BIT.getonebit(ref detect, (int)DEVICEFLAGS.STFLG_AMP_DV_ERRDISP);
              // Logging bit 0 is the fault switch, written by tag 0 in logging_Click.
              faultlogging.IsChecked = BIT.getonebit(ref globaldevicedata.supervision.logging, 0);
              thrmwrgdetect.IsChecked = BIT.getonebit(ref globaldevicedata.supervision.outputdetect[0].flags, (int)OUTPUTFLAGS.STFLG_AMP_OC_THRM_HDRM) || BIT.getonebit(ref globaldevicedata.supervision.outputdetect[1].flags, (int)OUTPUTFLAGS.STFLG_AMP_OC_THRM_HDRM);
              thrmwrglogging.IsChecked = BIT.getonebit(ref globaldevicedata.supervision.logging, 9) || BIT.getonebit(ref globaldevicedata.supervision.logging, 16);
              collecteddetect.IsChecked = BIT.getonebit(ref detect, (int)DEVICEFLAGS.STFLG_AMP_DV_COLLECT);
           }
        }
        /// <summary>
        /// Live pilot-fail LED for input c, read from the input state flags passed in. Offline, it
        /// gets the offline style and is cleared so that a stale reading is not shown.
        /// </summary>
        void SetInputFlags(int c, ref byte[] flags, ref byte[] detect)
        {
            unsafe
            {
                if (globaldevicedata.supervision.online != 0)
                {
                    inputpilotdetectled[c].Style = inputpilotdetectbled.Style = (Style)FindResource("RedGreenLedCheckBoxStyle");
                    inputpilotdetectled[c].IsChecked = BIT.getonebit(ref flags, (int)INPUTFLAGS.STFLG_AMP_IC_PILOTFAIL) ? true : false;
                }
                else
                {
                    inputpilotdetectled[c].Style = (Style)FindResource("OfflineLedCheckBoxStyle");
                    inputpilotdetectled[c].IsChecked = false;
                }
            }
        }
        /// <summary>
        /// Shows input c's pilot-detect switch from its detect flags. Its logging switch comes from
        /// logging bit 7 for channel 0 or bit 14 for channel 1, the bits logging_Click writes for
        /// tags 14 and 114.
        /// </summary>
        void SetInputConfigFlags(int c, ref byte[] flags, ref byte[] detect)
        {
           unsafe
           {
              inputpilotdetectdetect[c].IsChecked = BIT.getonebit(ref detect, (int)INPUTFLAGS.STFLG_AMP_IC_PILOTFAIL) ? true : false;
              inputpilotdetectlogging[c].IsChecked = BIT.getonebit(ref globaldevicedata.supervision.logging, c == 0 ? 7 : 14) ? true : false;
           }
        }
        /// <summary>
        /// Live output LEDs for channel c: protect follows GAINRED (bit 8), mute AMPFAIL (5),
        /// shorted Z_MIN (12), open Z_MAX (13) and output pilot PILOTFAIL (14). Offline, all five
        /// are restyled and cleared together.
        /// </summary>
        void SetOutputFlags(int c, ref byte[] flags, ref byte[] detect)
        {
            unsafe
            {
                if (globaldevicedata.supervision.online != 0)
                {
                    protectled[c].Style = muteled[c].Style = shortedled[c].Style = openled[c].Style = outputpilotdetectled[c].Style = (Style)FindResource("RedGreenLedCheckBoxStyle");
                    protectled[c].IsChecked = BIT.getonebit(ref globaldevicedata.supermeter_reading.output[c].stateflags, (int)OUTPUTFLAGS.STFLG_AMP_OC_GAINRED) ? true : false;
                    muteled[c].IsChecked = BIT.getonebit(ref globaldevicedata.supermeter_reading.output[c].stateflags, (int)OUTPUTFLAGS.STFLG_AMP_OC_AMPFAIL) ? true : false;
                    shortedled[c].IsChecked = BIT.getonebit(ref globaldevicedata.supermeter_reading.output[c].stateflags, (int)OUTPUTFLAGS.STFLG_AMP_OC_Z_MIN) ? true : false;
                    openled[c].IsChecked = BIT.getonebit(ref globaldevicedata.supermeter_reading.output[c].stateflags, (int)OUTPUTFLAGS.STFLG_AMP_OC_Z_MAX) ? true : false;
                    outputpilotdetectled[c].IsChecked = BIT.getonebit(ref globaldevicedata.supermeter_reading.output[c].stateflags, (int)OUTPUTFLAGS.STFLG_AMP_OC_PILOTFAIL) ? true : false;
                }
                else
                {
                    protectled[c].Style = muteled[c].Style = shortedled[c].Style = openled[c].Style = outputpilotdetectled[c].Style = (Style)FindResource("OfflineLedCheckBoxStyle");
                    protectled[c].IsChecked = muteled[c].IsChecked = shortedled[c].IsChecked = openled[c].IsChecked = outputpilotdetectled[c].IsChecked = false;
                }
            }
        }
        /// <summary>
        /// Detect and logging switches for output c. Detect bits use the same positions as the live
        /// flags. Logging uses bits 3 to 8 for channel 0 and 10 to 15 for channel 1, in the order
        /// protect, mute, shorted, open, input pilot, output pilot. This mapping must stay in step
        /// with logging_Click.
        /// </summary>
        void SetOutputConfigFlags(int c, ref byte[] flags, ref byte[] detect)
        {
           unsafe
           {
              protectdetect[c].IsChecked = BIT.getonebit(ref globaldevicedata.supervision.outputdetect[c].flags, (int)OUTPUTFLAGS.STFLG_AMP_OC_GAINRED) ? true : false;
              protectlogging[c].IsChecked = BIT.getonebit(ref globaldevicedata.supervision.logging, c == 0 ? 3 : 10) ? true : false;

              mutedetect[c].IsChecked = BIT.getonebit(ref globaldevicedata.supervision.outputdetect[c].flags, (int)OUTPUTFLAGS.STFLG_AMP_OC_AMPFAIL) ? true : false;
              mutelogging[c].IsChecked = BIT.getonebit(ref globaldevicedata.supervision.logging, c == 0 ? 4 : 11) ? true : false;

              shorteddetect[c].IsChecked = BIT.getonebit(ref globaldevicedata.supervision.outputdetect[c].flags, (int)OUTPUTFLAGS.STFLG_AMP_OC_Z_MIN) ? true : false;
              shortedlogging[c].IsChecked = BIT.getonebit(ref globaldevicedata.supervision.logging, c == 0 ? 5 : 12) ? true : false;

              opendetect[c].IsChecked = BIT.getonebit(ref globaldevicedata.supervision.outputdetect[c].flags, (int)OUTPUTFLAGS.STFLG_AMP_OC_Z_MAX) ? true : false;
              openlogging[c].IsChecked = BIT.getonebit(ref globaldevicedata.supervision.logging, c == 0 ? 6 : 13) ? true : false;

              outputpilotdetectdetect[c].IsChecked = BIT.getonebit(ref globaldevicedata.supervision.outputdetect[c].flags, (int)OUTPUTFLAGS.STFLG_AMP_OC_PILOTFAIL) ? true : false;
              outputpilotdetectlogging[c].IsChecked = BIT.getonebit(ref globaldevicedata.supervision.logging, c == 0 ? 8 : 15) ? true : false;
           }
        }

        /// <summary>
        /// Live 'collected' LED, taken from the device's COLLECT state flag (bit 4); it is cleared
        /// when the device is offline.
        /// </summary>
        void SetAmplifierFlag()
        {
            unsafe
            {
                if (globaldevicedata.supervision.online != 0)
                {
                    collectedled.Style = (Style)FindResource("RedGreenLedCheckBoxStyle");
                    collectedled.IsChecked = BIT.getonebit(ref globaldevicedata.supermeter_reading.device.stateflag, (int)DEVICEFLAGS.STFLG_AMP_DV_COLLECT) ? true : false;
                }
                else
                {
                    collectedled.Style = (Style)FindResource("OfflineLedCheckBoxStyle");
                    collectedled.IsChecked = false;
                }
            }
        }
        /// <summary>
        /// Amplifier-state detect reads the GLOBAL bit (5) of devicedetect, and its logging switch
        /// reads logging bit 17. Tag 30 writes both, in detect_Click and in logging_Click.
        /// </summary>
        void SetAmplifierConfigFlag()
        {
           unsafe
           {
              amplifierstatedetect.IsChecked = BIT.getonebit(ref globaldevicedata.supervision.devicedetect, (int)DEVICEFLAGS.STFLG_AMP_DV_GLOBAL) ? true : false;
              amplifierstatelogging.IsChecked = BIT.getonebit(ref globaldevicedata.supervision.logging, 17) ? true : false;
           }
        }
        /// <summary>
        /// Collected detect switch, read from bit 4 of devicedetect. detect_Click writes it for tag
        /// 40, and both refresh paths show it.
        /// </summary>
        void SetCollectConfigFlag()
        {
           unsafe
           {
              collecteddetect.IsChecked = BIT.getonebit(ref globaldevicedata.supervision.devicedetect, (int)DEVICEFLAGS.STFLG_AMP_DV_COLLECT) ? true : false;
           }
        }
        /// <summary>
        /// Selects the mode item with events off, so testgenmode_SelectionChanged does not send the
        /// value back. idx comes from bits 2 and 3 of devicebits, so it ranges from 0 to 3.
        /// </summary>
        void SetTestgenMode(uint idx)
        {
           enable_events = false;
           testgenmode.SelectedIndex = (int)idx;
           enable_events = true;
        }
        /// <summary>
        /// Same as SetTestgenMode but for the type combo. It also enables the frequency box only
        /// for type index 0, the same rule testgentype_SelectionChanged applies.
        /// </summary>
        void SetTestgenType(uint idx)
        {
           enable_events = false;
           testgentype.SelectedIndex = (int)idx;
           EnableFreqControl(testgentype.SelectedIndex == 0);
           enable_events = true;
        }

        /// <summary>
        /// Copies the device-wide type, mode and frequency, and both channels' level and enable,
        /// from devicesetting into the test generator controls. It sends nothing to the device.
        /// </summary>
        public void SetTestgenParameter()
        {
           unsafe
           {
              SetTestgenType(globaldevicedata.devicesetting.devicebits & 3);
              SetTestgenMode((globaldevicedata.devicesetting.devicebits >> 2) & 3);
              SetTestgenFreq(globaldevicedata.devicesetting.testgen_frequ);

              SetTestgenLevel(0, globaldevicedata.devicesetting.oc[0].testgen_level);
              SetTestgenLevel(1, globaldevicedata.devicesetting.oc[1].testgen_level);

              SetTestgenEnable(0, (globaldevicedata.devicesetting.oc[0].pilot_testgen_dcms_rx_mask >> 1) & 1);
              SetTestgenEnable(1, (globaldevicedata.devicesetting.oc[1].pilot_testgen_dcms_rx_mask >> 1) & 1);
           }
        }

        /// <summary>
        /// Updates the two GPI LEDs from an incoming configuration only when its first gpi byte
        /// differs from the one held in globaldevicedata. The first LED reads bit 7 and the second
        /// bit 6. The incoming configuration is not stored in globaldevicedata.
        /// </summary>
        public void SetConfigurationParameter(ref MCONFIGURATIONDLGDATA configuration)
        {
           unsafe
           {
              enable_events = false;
              if (globaldevicedata.configuration.gpi[0] != configuration.gpi[0])
              {
                 for (int i = 0; i < 2; i++)
                    gpileds[i].IsChecked = BIT.getonebit(ref configuration.gpi, 7 - i);
              }
              enable_events = true;
           }
        }
        /// <summary>
        /// Refresh for new meter readings: it updates the live LEDs, the GPIO and the collected
        /// detect switch, and leaves the other configuration controls as they are. Events stay off
        /// while the controls change.
        /// </summary>
        public void SetSupermeterParameter()
        {
            unsafe
            {
                enable_events = false;

                SetGPIO();
                SetDeviceFlags(ref globaldevicedata.supermeter_reading.device.stateflag, ref globaldevicedata.supervision.devicedetect);
                SetAmplifierFlag();
                SetCollectConfigFlag();
                for (int c = 0; c < 2; c++)
                {
                    SetInputFlags(c, ref globaldevicedata.supermeter_reading.input[c].stateflags, ref globaldevicedata.supervision.inputdetect[c].flags);
                    SetOutputFlags(c, ref globaldevicedata.supermeter_reading.output[c].stateflags, ref globaldevicedata.supervision.outputdetect[c].flags);
                }
                enable_events = true;
            }
        }
        /// <summary>
        /// Full refresh of the configuration side: test generator, GPIO, every detect and logging
        /// switch, the pilot tone toggles (bit 0 of each channel's mask) and the headroom box.
        /// Loaded calls it, and outside callers can call it after replacing globaldevicedata.
        /// </summary>
        public void SetSupervisionParameter()
        {
           unsafe
           {
              enable_events = false;

              SetTestgenParameter();
              SetGPIO();
              SetDeviceConfigFlags(ref globaldevicedata.supermeter_reading.device.stateflag, ref globaldevicedata.supervision.devicedetect);
              SetAmplifierConfigFlag();
              SetCollectConfigFlag();
              for (int c = 0; c < 2; c++)
              {
                 SetInputConfigFlags(c, ref globaldevicedata.supermeter_reading.input[c].stateflags, ref globaldevicedata.supervision.inputdetect[c].flags);
                 SetOutputConfigFlags(c, ref globaldevicedata.supermeter_reading.output[c].stateflags, ref globaldevicedata.supervision.outputdetect[c].flags);
                 SetPilottoneEnable(c, globaldevicedata.devicesetting.oc[c].pilot_testgen_dcms_rx_mask & 1);
              }
              SetHeadroom();
              enable_events = true;
           }
        }
        /// <summary>
        /// One box serves both channels; headroom shows the larger of the two rounded thresholds.
        /// </summary>
        public void SetHeadroom()
        {
           unsafe
           {
              headroom(ref thrmwrhdr, ref globaldevicedata.devicesetting.oc[0].thrm_hr_trs.lo, ref globaldevicedata.devicesetting.oc[1].thrm_hr_trs.lo);
           }
        }
        void SetTestgenEnable(int c, int enable)
        {
           enable_events = false;
           testgenenable[c].IsChecked = enable == 0 ? false : true;
           enable_events = true;
        }
        /// <summary>
        /// Stores f into testgen_frequ and shows it through freq.
        /// </summary>
        void SetTestgenFreq(float f)
        {
           enable_events = false;
           unsafe
           {
              freq(ref testgenfreq, ref globaldevicedata.devicesetting.testgen_frequ, f);
           }
           enable_events = true;
        }
        /// <summary>
        /// Stores the level f in dBu for channel chan and shows it both in dBu and in volts; for
        /// example, f = 0 shows "0 dBu" and "0.775 V".
        /// </summary>
        void SetTestgenLevel(int chan, float f)
        {
           enable_events = false;
           unsafe
           {
              gain(ref testgenlevel[chan], ref globaldevicedata.devicesetting.oc[chan].testgen_level, f);
              gaininV(ref testgenlevelinV[chan], (float)a_DBu2V(globaldevicedata.devicesetting.oc[chan].testgen_level), (float)a_DBu2V((float)f));
           }
           enable_events = true;
        }
        /// <summary>
        /// Shows channel idx's pilot tone toggle, taken from bit 0 of its mask.
        /// </summary>
        void SetPilottoneEnable(int idx, int enable)
        {
           enable_events = false;
           pilotenable[idx].IsChecked = enable == 0 ? false : true;
           enable_events = true;
        }
        /// <summary>
        /// When frequency does not apply, the box is disabled and dimmed to 40 percent opacity.
        /// </summary>
        private void EnableFreqControl(bool b)
        {
           testgenfreq.IsEnabled = b;
           testgenfreq.Opacity = b ? 1.0 : 0.4;
        }
        /// <summary>
        /// Writes the selected type into bits 0 and 1 of devicebits and keeps the mode and other
        /// bits; index 2 with devicebits 0b0101 gives 0b0110. Type is shared by both channels, so
        /// the generator settings of both channels are resent.
        /// </summary>
        private void testgentype_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
           if (this.enable_events == true)
           {
              unsafe
              {
                 globaldevicedata.devicesetting.devicebits = (globaldevicedata.devicesetting.devicebits & (0xffffffff & unchecked((uint)~3))) | (uint)testgentype.SelectedIndex;
                 if (globaldevicedata.hdev != (Int64)0)
                 {
                    // Each channel is updated and sent in turn, because both sends use the one
                    // testgen struct.
                    UpdateTestgenStruct(0);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, 0, 0, ref testgen);
                    UpdateTestgenStruct(1);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, 1, 0, ref testgen);
                 }
                 EnableFreqControl(testgentype.SelectedIndex == 0 ? true : false);
              }
           }
        }

        /// <summary>
        /// Writes the selected mode into bits 2 and 3 of devicebits; index 3 with devicebits 0b0001
        /// gives 0b1101. Mode is shared too, so both channels are resent.
        /// </summary>
        private void testgenmode_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
           if (this.enable_events == true)
           {
              unsafe
              {
                 globaldevicedata.devicesetting.devicebits = (globaldevicedata.devicesetting.devicebits & (0xffffffff & unchecked((uint)~(3 << 2)))) | (uint)(testgenmode.SelectedIndex << 2);
                 if (globaldevicedata.hdev != (Int64)0)
                 {
                    UpdateTestgenStruct(0);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, 0, 0, ref testgen);
                    UpdateTestgenStruct(1);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, 1, 0, ref testgen);
                 }
              }
           }
        }
        /// <summary>
        /// Formats the thermal threshold. Each value is rounded to whole degrees and the larger one
        /// is shown, so 12.4 and 12.6 show "13 ° C". When the box is read back, GetFloatFromString
        /// stops at the '°'.
        /// </summary>
        void headroom(ref UpDownControl control, ref float p1, ref float p2)
        {
           unsafe
           {
              float f1 = (float)Math.Round(p1, 0);
              float f2 = (float)Math.Round(p2, 0);
              string s = (f1 > f2 ? f1 : f2).ToString(CultureInfo.InvariantCulture) + " ° C";
              control.Text = s;
           }
        }
        /// <summary>
        /// Stores fval into parameter and shows it as a signed whole number of dBu: 3 shows "+3
        /// dBu", -2.6 shows "-3 dBu" and 0 shows "0 dBu". The stored value keeps its fraction; only
        /// the text is rounded.
        /// </summary>
        void gain(ref UpDownControl control, ref float parameter, float fval)
        {
           unsafe
           {
              parameter = fval;
              string s = parameter.ToString("+#;-#;0", CultureInfo.InvariantCulture) + " dBu";
              control.Text = s;
           }
        }
        /// <summary>
        /// Shows a value in volts with three decimals, so 0.775 becomes "0.775 V". The text is
        /// built from fval; parameter is a by-value copy that is replaced by fval before
        /// formatting.
        /// </summary>
        void gaininV(ref UpDownControl control, float parameter, float fval)
        {
           unsafe
           {
              parameter = fval;
              string s = parameter.ToString("F03", CultureInfo.InvariantCulture) + " V";
              control.Text = s;
           }
        }
        /// <summary>
        /// Stores fval and shows it rounded to whole hertz, switching to kilohertz when the rounded
        /// value is an exact multiple of 1000. So 1000 shows "1 kHz", 1500 shows "1500 Hz" and
        /// 20000 shows "20 kHz", and GetFreqFromString reads each form back to the same number.
        /// </summary>
        void freq(ref UpDownControl control, ref float parameter, float fval)
        {
           unsafe
           {
              int ival = (int)(fval + 0.5f);
              parameter = fval;
              int k = 0;
              // A value that rounds to 0 also takes this branch and shows "0 kHz".
              if (ival % 1000 == 0)
              {
                 ival /= 1000;
                 k = 1;
              }
              string s = ival.ToString(CultureInfo.InvariantCulture);
              if (k == 1)
              {
                 s += " kHz";
              }
              else
              {
                 s += " Hz";
              }
              control.Text = s;
           }
        }
        /// <summary>
        /// When the user abandons an edit, restores the box from the stored frequency.
        /// </summary>
        private void testgenfreq_ValueCancelled(object sender, RoutedEventArgs e)
        {
           unsafe
           {
              freq(ref testgenfreq, ref globaldevicedata.devicesetting.testgen_frequ, globaldevicedata.devicesetting.testgen_frequ);
           }
        }
        /// <summary>
        /// Parses the typed text, clamps it to 20 to 20000 Hz, then stores and redisplays it.
        /// Because the frequency is shared, it then resends both channels' generator settings. Text
        /// that cannot be parsed is replaced by the stored value.
        /// </summary>
        private void testgenfreq_ValueChanged(object sender, RoutedEventArgs e)
        {
           unsafe
           {
              int i;
              string input = testgenfreq.Text;

              if (GetFreqFromString(ref input, out i))
              {
                 if (i < 20) i = 20;
                 else if (i > 20000) i = 20000;
                 freq(ref testgenfreq, ref globaldevicedata.devicesetting.testgen_frequ, i);
                 if (globaldevicedata.hdev != (Int64)0)
                 {
                    UpdateTestgenStruct(0);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, 0, 0, ref testgen);
                    UpdateTestgenStruct(1);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, 1, 0, ref testgen);
                 }
              }
              else
              {
                 freq(ref testgenfreq, ref globaldevicedata.devicesetting.testgen_frequ, globaldevicedata.devicesetting.testgen_frequ);
              }
           }
        }
        /// <summary>
        /// Steps up from the displayed value: by 1 kHz from an exact kHz value, otherwise by 1 Hz.
        /// So 1 kHz goes to 2 kHz, 1500 Hz goes to 1501 Hz, and 20 kHz stays at 20 kHz after
        /// clamping.
        /// </summary>
        private void testgenfreq_ValueUp(object sender, RoutedEventArgs e)
        {
           unsafe
           {
              int i;
              string input = testgenfreq.Text;
              if (GetFreqFromString(ref input, out i))
              {
                 if (i % 1000 == 0)
                    i += 1000;
                 else i++;
                 if (i < 20) i = 20;
                 else if (i > 20000) i = 20000;
                 freq(ref testgenfreq, ref globaldevicedata.devicesetting.testgen_frequ, i);
                 if (globaldevicedata.hdev != (Int64)0)
                 {
                    UpdateTestgenStruct(0);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, 0, 0, ref testgen);
                    UpdateTestgenStruct(1);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, 1, 0, ref testgen);
                 }
              }
              else
              {
                 freq(ref testgenfreq, ref globaldevicedata.devicesetting.testgen_frequ, globaldevicedata.devicesetting.testgen_frequ);
              }
           }
        }
        /// <summary>
        /// Steps down by 1 kHz from an exact kHz value above 1 kHz, otherwise by 1 Hz. So 2 kHz
        /// goes to 1 kHz, 1 kHz goes to 999 Hz, and below 1 kHz the value moves in single hertz. 20
        /// Hz stays at 20 after clamping.
        /// </summary>
        private void testgenfreq_ValueDown(object sender, RoutedEventArgs e)
        {  
           unsafe
           {
              int i;
              string input = testgenfreq.Text;
              if (GetFreqFromString(ref input, out i))
              {
                 if (i % 1000 == 0 && i > 1000)
                    i -= 1000;
                 else i--;
                 if (i < 20) i = 20;
                 else if (i > 20000) i = 20000;
                 freq(ref testgenfreq, ref globaldevicedata.devicesetting.testgen_frequ, i);
                 if (globaldevicedata.hdev != (Int64)0)
                 {
                    UpdateTestgenStruct(0);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, 0, 0, ref testgen);
                    UpdateTestgenStruct(1);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, 1, 0, ref testgen);
                 }
              }
              else
              {
                 freq(ref testgenfreq, ref globaldevicedata.devicesetting.testgen_frequ, globaldevicedata.devicesetting.testgen_frequ);
              }
           }
        }
        /// <summary>
        /// Converts dBu to volts with 0 dBu = 0.775 V: +10 dBu gives about 2.4507 V and -20 dBu
        /// gives 0.0775 V.
        /// </summary>
        double a_DBu2V(double fval)
        {
           return Math.Pow(10.0, fval / 20.0) * 0.775;
        }
        /// <summary>
        /// Inverse of a_DBu2V: 0.775 V gives 0 dBu and 0.001 V gives about -57.8 dBu. A zero input
        /// gives negative infinity and a negative one NaN, which is why the volts handlers clamp to
        /// at least 0.001 V first.
        /// </summary>
        double a_V2DBu(double fval)
        {
           return Math.Log10(fval / 0.775) * 20.0;
        }
        /// <summary>
        /// Restores both the dBu box and its volts partner from the stored level of the channel
        /// named by the sender's Tag. The Tag must hold the channel number as text, because
        /// int.Parse throws on anything else.
        /// </summary>
        private void testgenlevel_ValueCancelled(object sender, RoutedEventArgs e)
        {
           unsafe
           {
              UpDownControl c = sender as UpDownControl;
              int idx = int.Parse(c.Tag.ToString());
              gain(ref c, ref globaldevicedata.devicesetting.oc[idx].testgen_level, globaldevicedata.devicesetting.oc[idx].testgen_level);
              gaininV(ref testgenlevelinV[idx], (float)a_DBu2V(globaldevicedata.devicesetting.oc[idx].testgen_level), (float)a_DBu2V(globaldevicedata.devicesetting.oc[idx].testgen_level));
           }
        }
        /// <summary>
        /// Parses the dBu box, clamps it to -60 up to MAX_TESTGENLEVEL, stores it and refreshes
        /// both the dBu and volts boxes. Level is per channel, so only this channel's TESTGEN
        /// payload is sent. "+12 dBu" is clamped to +10 and shows 2.451 V.
        /// </summary>
        private void testgenlevel_ValueChanged(object sender, RoutedEventArgs e)
        {
           unsafe
           {
              UpDownControl c = sender as UpDownControl;
              int idx = int.Parse(c.Tag.ToString());
              float fval;
              string s = c.Text;
              if (GetFloatFromString(ref s, out fval))
              {
                 if (fval < -60f) fval = -60f;
                 else if (fval > MAX_TESTGENLEVEL) fval = MAX_TESTGENLEVEL;
                 gain(ref testgenlevel[idx], ref globaldevicedata.devicesetting.oc[idx].testgen_level, fval);
                 gaininV(ref testgenlevelinV[idx], (float)a_DBu2V(globaldevicedata.devicesetting.oc[idx].testgen_level), (float)a_DBu2V((float)fval));
                 if (globaldevicedata.hdev != (Int64)0)
                 {
                    UpdateTestgenStruct(idx);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, idx, 0, ref testgen);
                 }
              }
              else
              {
                 gain(ref c, ref globaldevicedata.devicesetting.oc[idx].testgen_level, globaldevicedata.devicesetting.oc[idx].testgen_level);
                 gaininV(ref testgenlevelinV[idx], (float)a_DBu2V(globaldevicedata.devicesetting.oc[idx].testgen_level), (float)a_DBu2V(globaldevicedata.devicesetting.oc[idx].testgen_level));
              }
           }
        }
        /// <summary>
        /// Adds 1 dB to the displayed value before clamping. The display is rounded to whole dB, so
        /// a stored 3.4 shows "+3 dBu" and steps to 4.
        /// </summary>
        private void testgenlevel_ValueUp(object sender, RoutedEventArgs e)
        {
           unsafe
           {
              UpDownControl c = sender as UpDownControl;
              int idx = int.Parse(c.Tag.ToString());
              float fval;
              string s = c.Text;
              if (GetFloatFromString(ref s, out fval))
              {
                 fval = fval + 1f;
                 if (fval < -60f) fval = -60f;
                 else if (fval > MAX_TESTGENLEVEL) fval = MAX_TESTGENLEVEL;
                 gain(ref c, ref globaldevicedata.devicesetting.oc[idx].testgen_level, fval);
                 gaininV(ref testgenlevelinV[idx], (float)a_DBu2V(globaldevicedata.devicesetting.oc[idx].testgen_level), (float)a_DBu2V((float)fval));
                 if (globaldevicedata.hdev != (Int64)0)
                 {
                    UpdateTestgenStruct(idx);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, idx, 0, ref testgen);
                 }
              }
              else
              {
                 gain(ref c, ref globaldevicedata.devicesetting.oc[idx].testgen_level, globaldevicedata.devicesetting.oc[idx].testgen_level);
                 gaininV(ref testgenlevelinV[idx], (float)a_DBu2V(globaldevicedata.devicesetting.oc[idx].testgen_level), (float)a_DBu2V(globaldevicedata.devicesetting.oc[idx].testgen_level));
              }
           }
        }
        /// <summary>
        /// Same as ValueUp but steps down 1 dB; -60 dBu stays at -60.
        /// </summary>
        private void testgenlevel_ValueDown(object sender, RoutedEventArgs e)
        {
           unsafe
           {
              UpDownControl c = sender as UpDownControl;
              int idx = int.Parse(c.Tag.ToString());
              float fval;
              string s = c.Text;
              if (GetFloatFromString(ref s, out fval))
              {
                 fval = fval - 1f;
                 if (fval < -60f) fval = -60f;
                 else if (fval > MAX_TESTGENLEVEL) fval = MAX_TESTGENLEVEL;
                 gain(ref c, ref globaldevicedata.devicesetting.oc[idx].testgen_level, fval);
                 gaininV(ref testgenlevelinV[idx], (float)a_DBu2V(globaldevicedata.devicesetting.oc[idx].testgen_level), (float)a_DBu2V((float)fval));
                 if (globaldevicedata.hdev != (Int64)0)
                 {
                    UpdateTestgenStruct(idx);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, idx, 0, ref testgen);
                 }
              }
              else
              {
                 gain(ref c, ref globaldevicedata.devicesetting.oc[idx].testgen_level, globaldevicedata.devicesetting.oc[idx].testgen_level);
                 gaininV(ref testgenlevelinV[idx], (float)a_DBu2V(globaldevicedata.devicesetting.oc[idx].testgen_level), (float)a_DBu2V(globaldevicedata.devicesetting.oc[idx].testgen_level));
              }
           }
        }
        /// <summary>
        /// Restores the volts box and its dBu partner from the stored level.
        /// </summary>
        private void testgenlevelinV_ValueCancelled(object sender, RoutedEventArgs e)
        {
           unsafe
           {
              UpDownControl c = sender as UpDownControl;
              int idx = int.Parse(c.Tag.ToString());
              gain(ref testgenlevel[idx], ref globaldevicedata.devicesetting.oc[idx].testgen_level, globaldevicedata.devicesetting.oc[idx].testgen_level);
              gaininV(ref c, (float)a_DBu2V(globaldevicedata.devicesetting.oc[idx].testgen_level), (float)a_DBu2V(globaldevicedata.devicesetting.oc[idx].testgen_level));
           }
        }
        /// <summary>
        /// Parses the volts box, clamps it to 0.001 V up to MAX_TESTGENLEVELINV, converts the
        /// result to dBu and stores that as the level, so the device level stays in dBu. Typing
        /// 0.775 stores about 0 dBu.
        /// </summary>
        private void testgenlevelinV_ValueChanged(object sender, RoutedEventArgs e)
        {
           unsafe
           {
              UpDownControl c = sender as UpDownControl;
              int idx = int.Parse(c.Tag.ToString());
              float fval;
              string s = c.Text;
              if (GetFloatFromString(ref s, out fval))
              {
                 // The 0.001 V floor keeps a_V2DBu away from zero or negative input.
                 if (fval < .001)
                    fval = .001f;
                 else if (fval > MAX_TESTGENLEVELINV)
                    fval = MAX_TESTGENLEVELINV;
                 fval = (float)a_V2DBu(fval);
                 gain(ref testgenlevel[idx], ref globaldevicedata.devicesetting.oc[idx].testgen_level, fval);
                 gaininV(ref c, (float)a_DBu2V(globaldevicedata.devicesetting.oc[idx].testgen_level), (float)a_DBu2V((float)fval));
                 if (globaldevicedata.hdev != (Int64)0)
                 {
                    UpdateTestgenStruct(idx);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, idx, 0, ref testgen);
                 }
              }
              else
              {
                 gain(ref testgenlevel[idx], ref globaldevicedata.devicesetting.oc[idx].testgen_level, globaldevicedata.devicesetting.oc[idx].testgen_level);
                 gaininV(ref c, (float)a_DBu2V(globaldevicedata.devicesetting.oc[idx].testgen_level), (float)a_DBu2V(globaldevicedata.devicesetting.oc[idx].testgen_level));
              }
           }
        }
        /// <summary>
        /// Steps the displayed voltage up by 0.01 V. The box shows three decimals, so 0.775 goes to
        /// 0.785 before clamping and conversion.
        /// </summary>
        private void testgenlevelinV_ValueUp(object sender, RoutedEventArgs e)
        {
           unsafe
           {
              UpDownControl c = sender as UpDownControl;
              int idx = int.Parse(c.Tag.ToString());
              float fval;
              string s = c.Text;
              if (GetFloatFromString(ref s, out fval))
              {
                 fval = fval + .01f;
                 if (fval < .001)
                    fval = .001f;
                 else if (fval > MAX_TESTGENLEVELINV)
                    fval = MAX_TESTGENLEVELINV;
                 fval = (float)a_V2DBu(fval);
                 gain(ref testgenlevel[idx], ref globaldevicedata.devicesetting.oc[idx].testgen_level, fval);
                 gaininV(ref c, (float)a_DBu2V(globaldevicedata.devicesetting.oc[idx].testgen_level), (float)a_DBu2V((float)fval));
                 if (globaldevicedata.hdev != (Int64)0)
                 {
                    UpdateTestgenStruct(idx);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, idx, 0, ref testgen);
                 }
              }
              else
              {
                 gain(ref testgenlevel[idx], ref globaldevicedata.devicesetting.oc[idx].testgen_level, globaldevicedata.devicesetting.oc[idx].testgen_level);
                 gaininV(ref c, (float)a_DBu2V(globaldevicedata.devicesetting.oc[idx].testgen_level), (float)a_DBu2V(globaldevicedata.devicesetting.oc[idx].testgen_level));
              }
           }
        }
        /// <summary>
        /// Steps down by 0.01 V. From 0.005 the result falls below the floor and becomes 0.001 V,
        /// and a NaN result is also sent to the floor.
        /// </summary>
        private void testgenlevelinV_ValueDown(object sender, RoutedEventArgs e)
        {
           unsafe
           {
              UpDownControl c = sender as UpDownControl;
              int idx = int.Parse(c.Tag.ToString());
              float fval;
              string s = c.Text;
              if (GetFloatFromString(ref s, out fval))
              {
                 fval = fval - .01f;
                 if (fval < .001 || float.IsNaN(fval))
                    fval = .001f;
                 else if (fval > MAX_TESTGENLEVELINV)
                    fval = MAX_TESTGENLEVELINV;
                 fval = (float)a_V2DBu(fval);
                 gain(ref testgenlevel[idx], ref globaldevicedata.devicesetting.oc[idx].testgen_level, fval);
                 gaininV(ref c, (float)a_DBu2V(globaldevicedata.devicesetting.oc[idx].testgen_level), (float)a_DBu2V((float)fval));
                 if (globaldevicedata.hdev != (Int64)0)
                 {
                    UpdateTestgenStruct(idx);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, idx, 0, ref testgen);
                 }
              }
              else
              {
                 gain(ref testgenlevel[idx], ref globaldevicedata.devicesetting.oc[idx].testgen_level, globaldevicedata.devicesetting.oc[idx].testgen_level);
                 gaininV(ref c, (float)a_DBu2V(globaldevicedata.devicesetting.oc[idx].testgen_level), (float)a_DBu2V(globaldevicedata.devicesetting.oc[idx].testgen_level));
              }
           }
        }
        /// <summary>
        /// Redisplays the stored thresholds in the sender box.
        /// </summary>
        private void headroom_ValueCancelled(object sender, RoutedEventArgs e)
        {
           unsafe
           {
              UpDownControl c = sender as UpDownControl;
              int idx = int.Parse(c.Tag.ToString());
              headroom(ref c, ref globaldevicedata.devicesetting.oc[0].thrm_hr_trs.lo, ref globaldevicedata.devicesetting.oc[1].thrm_hr_trs.lo);
           }
        }
        /// <summary>
        /// Reads the shared thrmwrhdr box, clamps it to 0 up to MAX_HEADROOM and writes the same
        /// threshold to both outputs; "35 ° C" becomes 30. It then sends the whole devicesetting
        /// structure rather than a TESTGEN payload.
        /// </summary>
        private void headroom_ValueChanged(object sender, RoutedEventArgs e)
        {
           unsafe
           {
              UpDownControl c = sender as UpDownControl;
              int idx = int.Parse(c.Tag.ToString());
              float fval;

              string s = thrmwrhdr.Text;
              if (GetFloatFromString(ref s, out fval))
              {
                 if (fval < 0f) fval = 0f;
                 else if (fval > MAX_HEADROOM) fval = MAX_HEADROOM;
                 globaldevicedata.devicesetting.oc[0].thrm_hr_trs.lo = globaldevicedata.devicesetting.oc[1].thrm_hr_trs.lo = fval;
                 // Both display arguments are the new value, so the box shows it rounded to whole
                 // degrees.
                 headroom(ref c, ref fval, ref fval);
                 if (globaldevicedata.hdev != (Int64)0)
                 {
                    fnPtrCommand(globaldevicedata.hdev, CMD.DEVICESETTING, 0, 0, ref globaldevicedata.devicesetting);
                 }
              }
              else
              {
                 headroom(ref c, ref globaldevicedata.devicesetting.oc[0].thrm_hr_trs.lo, ref globaldevicedata.devicesetting.oc[1].thrm_hr_trs.lo);
              }
           }
        }
        /// <summary>
        /// Steps the shown threshold up one degree. The box shows a rounded value, so a stored 12.4
        /// shows 12 and steps to 13.
        /// </summary>
        private void headroom_ValueUp(object sender, RoutedEventArgs e)
        {
           unsafe
           {
              UpDownControl c = sender as UpDownControl;
              int idx = int.Parse(c.Tag.ToString());
              float fval;

              string s = thrmwrhdr.Text;
              if (GetFloatFromString(ref s, out fval))
              {
                 ++fval;
                 if (fval < 0f) fval = 0f;
                 else if (fval > MAX_HEADROOM) fval = MAX_HEADROOM;
                 globaldevicedata.devicesetting.oc[0].thrm_hr_trs.lo = globaldevicedata.devicesetting.oc[1].thrm_hr_trs.lo = fval;
                 headroom(ref c, ref fval, ref fval);
                 if (globaldevicedata.hdev != (Int64)0)
                 {
                    fnPtrCommand(globaldevicedata.hdev, CMD.DEVICESETTING, 0, 0, ref globaldevicedata.devicesetting);
                 }
              }
              else
              {
                 headroom(ref c, ref globaldevicedata.devicesetting.oc[0].thrm_hr_trs.lo, ref globaldevicedata.devicesetting.oc[1].thrm_hr_trs.lo);
              }
           }
        }
        /// <summary>
        /// Steps down one degree; 0 stays at 0.
        /// </summary>
        private void headroom_ValueDown(object sender, RoutedEventArgs e)
        {
           unsafe
           {
              UpDownControl c = sender as UpDownControl;
              int idx = int.Parse(c.Tag.ToString());
              float fval;

              string s = thrmwrhdr.Text;
              if (GetFloatFromString(ref s, out fval))
              {
                 --fval;
                 if (fval < 0f) fval = 0f;
                 else if (fval > MAX_HEADROOM) fval = MAX_HEADROOM;
                 globaldevicedata.devicesetting.oc[0].thrm_hr_trs.lo = globaldevicedata.devicesetting.oc[1].thrm_hr_trs.lo = fval;
                 headroom(ref c, ref fval, ref fval);
                 if (globaldevicedata.hdev != (Int64)0)
                 {
                    fnPtrCommand(globaldevicedata.hdev, CMD.DEVICESETTING, 0, 0, ref globaldevicedata.devicesetting);
                 }
              }
              else
              {
                 headroom(ref c, ref globaldevicedata.devicesetting.oc[0].thrm_hr_trs.lo, ref globaldevicedata.devicesetting.oc[1].thrm_hr_trs.lo);
              }
           }
        }
        /// <summary>
        /// Sets the COLLECT bit in clrflags.devicedetect and sends the struct with CLRSTATEFLAGS.
        /// The bit stays set in clrflags afterwards, and the other bytes keep the zero values
        /// allocated in the constructor.
        /// </summary>
        private void clear_Click(object sender, RoutedEventArgs e)
        {
           unsafe
           {
              BIT.setonebit(ref clrflags.devicedetect, (int)DEVICEFLAGS.STFLG_AMP_DV_COLLECT, true);
              if (globaldevicedata.hdev != (Int64)0)
              {
                 fnPtrCommand(globaldevicedata.hdev, CMD.CLRSTATEFLAGS, 0, 0, ref clrflags);
              }
           }
        }

        /// <summary>
        /// Sets or clears bit 1 (generator enable) of the channel's mask, keeping bit 0 (pilot
        /// tone), then sends this channel's TESTGEN payload. The enable_events check ignores clicks
        /// while the controls are being refreshed.
        /// </summary>
        private void testgenenable_Click(object sender, RoutedEventArgs e)
        {
           unsafe
           {
              int idx = int.Parse((sender as ToggleButton).Tag.ToString());

              if (enable_events)
              {
                 if (testgenenable[idx].IsChecked == true)
                    globaldevicedata.devicesetting.oc[idx].pilot_testgen_dcms_rx_mask |= 2;
                 else
                    globaldevicedata.devicesetting.oc[idx].pilot_testgen_dcms_rx_mask &= unchecked((ushort)~2);
                 if (globaldevicedata.hdev != (Int64)0)
                 {
                    UpdateTestgenStruct(idx);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, idx, 0, ref testgen);
                 }
              }
           }
        }
        /// <summary>
        /// Sets or clears bit 0 of the channel's mask. Unlike the generator toggle, the pilot tone
        /// is sent as part of the whole devicesetting structure with DEVICESETTING.
        /// </summary>
        private void pilotenable_Click(object sender, RoutedEventArgs e)
        {
           unsafe
           {
              ToggleButton b = sender as ToggleButton;
              int idx = int.Parse(b.Tag.ToString());
              if (b.IsChecked == true)
                 globaldevicedata.devicesetting.oc[idx].pilot_testgen_dcms_rx_mask |= 1;
              else
                 globaldevicedata.devicesetting.oc[idx].pilot_testgen_dcms_rx_mask &= unchecked((ushort)~1);
              if (globaldevicedata.hdev != (Int64)0)
              {
                 fnPtrCommand(globaldevicedata.hdev, CMD.DEVICESETTING, 0, 0, ref globaldevicedata.devicesetting);
              }
           }
        }
        /// <summary>
        /// Tags encode channel times 100 plus a code, so tag 112 means channel 1, code 12 (shorted,
        /// Z_MIN). Codes 0, 1, 30 and 40 are device-wide, and code 1 sets the thermal bit on both
        /// outputs. An unknown code changes nothing, but the supervision structure is still sent.
        /// </summary>
        private void detect_Click(object sender, RoutedEventArgs e)
        {
          unsafe
          {
              CheckBox c = sender as CheckBox;
              int tag = int.Parse(c.Tag.ToString());
              int channel = tag / 100;
              tag %= 100;

              bool b = false;
              if (c.IsChecked == true)
                  b = true;
              switch (tag)
              {
                  case 0: BIT.setonebit(ref globaldevicedata.supervision.devicedetect, (int)DEVICEFLAGS.STFLG_AMP_DV_ERRDISP, b);
                      break;
                  case 1:
                      BIT.setonebit ( ref globaldevicedata.supervision.outputdetect[0].flags, (int)OUTPUTFLAGS.STFLG_AMP_OC_THRM_HDRM, b);
                      BIT.setonebit ( ref globaldevicedata.supervision.outputdetect[1].flags, (int)OUTPUTFLAGS.STFLG_AMP_OC_THRM_HDRM, b);
                      break;
                  case 10:
                      BIT.setonebit ( ref globaldevicedata.supervision.outputdetect[channel].flags, (int)OUTPUTFLAGS.STFLG_AMP_OC_GAINRED, b);
                      break;
                  case 11:
                      BIT.setonebit ( ref globaldevicedata.supervision.outputdetect[channel].flags, (int)OUTPUTFLAGS.STFLG_AMP_OC_AMPFAIL, b);
                      break;
                  case 12:
                      BIT.setonebit ( ref globaldevicedata.supervision.outputdetect[channel].flags, (int)OUTPUTFLAGS.STFLG_AMP_OC_Z_MIN, b);
                      break;
                  case 13:
                      BIT.setonebit ( ref globaldevicedata.supervision.outputdetect[channel].flags, (int)OUTPUTFLAGS.STFLG_AMP_OC_Z_MAX, b);
                      break;
                  case 14:
                      BIT.setonebit ( ref globaldevicedata.supervision.inputdetect[channel].flags, (int)INPUTFLAGS.STFLG_AMP_IC_PILOTFAIL, b);
                      break;
                  case 15:
                      BIT.setonebit ( ref globaldevicedata.supervision.outputdetect[channel].flags, (int)OUTPUTFLAGS.STFLG_AMP_OC_PILOTFAIL, b);
                      break;
                  case 30:
                      BIT.setonebit ( ref globaldevicedata.supervision.devicedetect, (int)DEVICEFLAGS.STFLG_AMP_DV_GLOBAL, b);
                      break;
                  case 40:
                      BIT.setonebit ( ref globaldevicedata.supervision.devicedetect, (int)DEVICEFLAGS.STFLG_AMP_DV_COLLECT, b);
                      break;
              }
              if (globaldevicedata.hdev != (Int64)0)
              {
                  fnPtrCommand ( globaldevicedata.hdev, CMD.SUPERVISION, 0, 0, ref globaldevicedata.supervision );
              }
          }
        }

        /// <summary>
        /// Uses the same tag scheme as detect_Click but writes logging bits: 0 for fault, 9 and 16
        /// together for thermal, 3 to 8 for channel 0, 10 to 15 for channel 1 and 17 for amplifier
        /// state. For example, tag 113 sets bit 13. Code 40 has no logging bit here.
        /// </summary>
        private void logging_Click(object sender, RoutedEventArgs e)
        {
          unsafe
          {
              CheckBox c = sender as CheckBox;
              int tag = int.Parse ( c.Tag.ToString ( ) );
              int channel = tag / 100;
              tag %= 100;

              bool b = false;
              if (c.IsChecked == true)
                  b = true;
              switch (tag)
              {
                  case 0: 
                      BIT.setonebit ( ref globaldevicedata.supervision.logging, 0, b );
                      break;
                  case 1:
                      BIT.setonebit ( ref globaldevicedata.supervision.logging, 9, b );
                      BIT.setonebit ( ref globaldevicedata.supervision.logging, 16, b );
                      break;
                  case 10:
                      BIT.setonebit ( ref globaldevicedata.supervision.logging, channel == 0 ? 3 : 10, b );
                      break;
                  case 11:
                      BIT.setonebit ( ref globaldevicedata.supervision.logging, channel == 0 ? 4 : 11, b );
                      break;
                  case 12:
                      BIT.setonebit ( ref globaldevicedata.supervision.logging, channel == 0 ? 5 : 12, b );
                      break;
                  case 13:
                      BIT.setonebit ( ref globaldevicedata.supervision.logging, channel == 0 ? 6 : 13, b );
                      break;
                  case 14:
                      BIT.setonebit ( ref globaldevicedata.supervision.logging, channel == 0 ? 7 : 14, b );
                      break;
                  case 15:
                      BIT.setonebit ( ref globaldevicedata.supervision.logging, channel == 0 ? 8 : 15, b );
                      break;
                  case 30:
                      BIT.setonebit ( ref globaldevicedata.supervision.logging, 17, b );
                      break;
              }
              if (globaldevicedata.hdev != (Int64)0)
              {
                  fnPtrCommand ( globaldevicedata.hdev, CMD.SUPERVISION, 0, 0, ref globaldevicedata.supervision );
              }
          }
        }
        /// <summary>
        /// Tag 0 drives bit 31 of gposwtch (0x80000000) and tag 1 drives bit 30 (0x40000000), the
        /// bits SetGPIO reads back. The whole supervision structure is then sent.
        /// </summary>
        private void gpo_Click(object sender, RoutedEventArgs e)
        {
          unsafe
          {
              ToggleButton b = sender as ToggleButton;
              int tag = int.Parse ( b.Tag.ToString ( ) );
              if (b.IsChecked == true)
                  globaldevicedata.supervision.gposwtch |= (1 << (31 - tag));
              else
                  globaldevicedata.supervision.gposwtch &= unchecked((int)(~(1 << (31 - tag))));
              if (globaldevicedata.hdev != (Int64)0)
              {
                  fnPtrCommand ( globaldevicedata.hdev, CMD.SUPERVISION, 0, 0, ref globaldevicedata.supervision );
              }
          }
        }
    }
}
