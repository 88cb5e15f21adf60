/*
 * Displays one device's supervision state and edits its test generator, GPO switches, logging bits
 * and per-channel pilot and EOL settings, keeping everything in the shared DEVICE object held in
 * globaldevicedata. The owner assigns globaldevicedata and calls setNrOfChannels. On Loaded, the
 * same object is handed to the device, external and channel sections, and SetSupervisionParameter
 * fills the controls. Later refreshes arrive through SetSupermeterParameter,
 * SetConfigurationParameter, setStateFlags and setGlobalCheck. User edits are parsed, clamped,
 * written into globaldevicedata and, when hdev is non-zero, sent through the native
 * TGXRemoteAmpsUI entry points.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Threading;
using System.Runtime.InteropServices;
using System.Globalization;



namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for SupervisionWindow.xaml
    /// </summary>
    public partial class SupervisionWindow : UserControl
    {

        /// <summary>
        /// Handed to devicesection, externalsection and every channel section in
        /// UserControl_Loaded. It must be assigned before setNrOfChannels or Loaded runs, because
        /// nearly every method dereferences it directly; SetGPIO is the only method that tests it
        /// for null.
        /// </summary>
        public DEVICE globaldevicedata;                 // global device data
        
        /// <summary>
        /// Native command entry points. Each takes the device handle (globaldevicedata.hdev), a CMD
        /// code, a channel index and a second index that every call in this class passes as 0. The
        /// fnPtrCommand overloads differ only in the structure passed by ref, so the library
        /// receives its address and the overload is chosen from the argument's type.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI")]
        private static extern int fnPtrCommand(Int64 h, CMD cmd, int c, int idx, ref MSUPERVISIONDLGDATA sv);

        [DllImport("TGXRemoteAmpsUI")]
        private static extern int fnPtrCommand(Int64 h, CMD cmd, int c, int idx, ref MDEVICESETTING ds);

        [DllImport("TGXRemoteAmpsUI")]
        private static extern int fnPtrCommand(Int64 h, CMD cmd, int c, int idx, ref MTESTGENDLGDATA ds);

        /// <summary>
        /// Carries single integer values: the pilot tone enable as 1 or 0, and 0 for the uptime
        /// reset.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI")]
        private static extern int fnIntCommand(Int64 h, CMD cmd, int c, int idx, int v);

        /// <summary>
        /// Carries one channel's pilot tone level.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI")]
        private static extern int fnFloatCommand(Int64 h, CMD cmd, int c, int idx, float v);

        [DllImport("TGXRemoteAmpsUI")]
        private static extern int fnPtrCommand(Int64 h, CMD cmd, int c, int idx, ref MSTATEFLAGS_DATA data);

        [DllImport("TGXRemoteAmpsUI")]
        private static extern int fnPtrCommand(Int64 h, CMD cmd, int c, int idx, ref MSTATEFLAGS data);

        private enum INPUTFLAGS
        {
            STFLG_AMP_IC_PILOTFAIL = 0,

        };

        /// <summary>
        /// These values match the bit positions SetOutputFlags reads from each channel's output
        /// stateflags: 5, 8, 12, 13 and 14.
        /// </summary>
        private enum OUTPUTFLAGS
        {
            STFLG_AMP_OC_AMPFAIL = 5,
            STFLG_AMP_OC_GAINRED = 8,
            STFLG_AMP_OC_Z_MIN = 12,
            STFLG_AMP_OC_Z_MAX = 13,
            STFLG_AMP_OC_PILOTFAIL = 14,
            STFLG_AMP_OC_THRM_HDRM = 16,

        };

        private enum DEVICEFLAGS
        {
            STFLG_AMP_DV_COLLECT = 4,
            STFLG_AMP_DV_GLOBAL = 5,
            STFLG_AMP_DV_ERRDISP = 17,

        };

        /// <summary>
        /// Scratch structure that UpdateTestgenStruct rebuilds right before each TESTGEN,
        /// TESTGENTYPE, TESTGENMODE or TESTGENFREQ command. Its contents are only meaningful
        /// immediately after that call.
        /// </summary>
        private MTESTGENDLGDATA testgen = new MTESTGENDLGDATA();
        /// <summary>
        /// Holds the flags last passed to setStateFlags, or the empty arrays built in the
        /// constructor. detect_Click edits bit 0 of stateflags.dev and sends the whole structure
        /// back.
        /// </summary>
        private MSTATEFLAGS_DATA stateflags_ = new MSTATEFLAGS_DATA();
        /// <summary>
        /// Holds the last global-check data, which is re-applied to the device and external
        /// sections whenever the control becomes visible.
        /// </summary>
        private MGLOBALCHECK_DATA globalcheck_ = new MGLOBALCHECK_DATA();

        /// <summary>
        /// Reads a frequency typed as "440 Hz" or "2k". Digits are collected, spaces are skipped,
        /// and 'k' or 'K' ends the scan and multiplies by 1000. The first '.' or ',' is copied as
        /// the decimal point, and any other character ends the scan, so unit text is ignored. An
        /// empty digit string makes TryParse fail and returns false.
        /// </summary>
        private bool GetFreqFromString(ref string s, out int ival)
        {
            int multi = 0;
            int dec = 0;
            string ss = "";
            ival = 0;

            // Example: "2.5 kHz" collects "2.5", skips the space, stops at 'k' with multi set, and
            // yields 2500. "440 Hz" stops at 'H' and yields 440. "1 000" becomes "1000" because
            // spaces are skipped.
            foreach (char c in s)
            {
                if (c >= '0' && c <= '9')
                {
                    ss += c;
                    continue;
                }
                else if (c == '.' || c == ',')
                {
                    // A second separator is not added: dec is already 1, so the character falls
                    // through to the checks below and, being neither 'k' nor a space, ends the
                    // scan. "1.2.3" therefore reads as 1.2 and rounds to 1.
                    if (dec == 0)
                    {
                        dec = 1;
                        ss += '.';
                        continue;
                    };
                };

                if (c == 'k' || c == 'K')
                {
                    multi = 1;
                    break;
                }
                else if (c == ' ')
                    continue;

                break;
            };
            // A '-' ends the scan before any digit is kept, so a leading minus leaves an empty
            // string and the parse fails.
            float fval = 0;
            if (float.TryParse(ss, NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent, (IFormatProvider)CultureInfo.InvariantCulture, out fval))
            {
                if (multi == 1)
                    fval *= 1000;
                // Only non-negative values reach this point, so adding 0.5 before truncating
                // rounds half up; 999.6 becomes 1000.
                ival = (int)(fval + 0.5f);
                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Keeps digits, '.', ',', '-' and '+', skips spaces and stops at any other character, so
        /// "-12.5 dBu" yields -12.5 and "0.245 V" yields 0.245. Commas are not converted, and
        /// TryParse with invariant culture and AllowThousands treats ',' as a group separator, not
        /// a decimal point. If no usable characters are collected, the parse fails and fval is 0.
        /// </summary>
        private bool GetFloatFromString(ref string s, out float fval)
        {
            fval = 0;
            string ss = "";

            foreach (char c in s)
            {
                if ((c >= '0' && c <= '9') || c == '.' || c == ',' || c == '-' || c == '+')
                {
                    ss += c;
                    continue;
                };
                if (c == ' ')
                    continue;

                break;
            };
            return float.TryParse(ss, NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent, (IFormatProvider)CultureInfo.InvariantCulture, out fval);

        }

        private float MAX_HEADROOM = 30; // 30degree Celsius
        /// <summary>
        /// Upper clamp in dBu for every test generator level handler; the lower clamp of -60 is
        /// written inline in each handler.
        /// </summary>
        private float MAX_TESTGENLEVEL = 10;    // +10dBu
        /// <summary>
        /// The same ceiling in volts: a_DBu2V(10) = 0.775 * 10^0.5 ≈ 2.4508. Clamping to this value
        /// and converting back gives about 9.9998 dBu, which gain shows as "+10.0 dBu".
        /// </summary>
        private float MAX_TESTGENLEVELINV = 2.4507f; // +10dBu in Volt
        /// <summary>
        /// Per-channel controls indexed 0 to 7. The constructor fills them from the named XAML
        /// elements so that handlers can reach a channel through the integer in the sender's Tag.
        /// </summary>
        private QuasaRel.UpDownControl[] testgenlevel = new QuasaRel.UpDownControl[8];
        private QuasaRel.UpDownControl[] testgenlevelinV = new QuasaRel.UpDownControl[8];
        private ToggleButton[] testgenenable = new ToggleButton[8];
        private ToggleButton[] pilotenable = new ToggleButton[8];
        private System.Windows.Controls.CheckBox[] gpileds = new CheckBox[2];
        private System.Windows.Controls.Label[] gpilabel = new Label[2];

        /// <summary>
        /// Indexed by channel. The flag setters skip any channel whose protectdetect entry is null,
        /// so these arrays may stay partly empty.
        /// </summary>
        private System.Windows.Controls.CheckBox[] inputpilotdetectled = new CheckBox[8];
        private System.Windows.Controls.CheckBox[] inputpilotdetectdetect = new CheckBox[8];
        private System.Windows.Controls.CheckBox[] inputpilotdetectlogging = new CheckBox[8];
        private System.Windows.Controls.CheckBox[] protectled = new CheckBox[8];
        private System.Windows.Controls.CheckBox[] protectdetect = new CheckBox[8];
        private System.Windows.Controls.CheckBox[] protectlogging = new CheckBox[8];
        private System.Windows.Controls.CheckBox[] muteled = new CheckBox[8];
        private System.Windows.Controls.CheckBox[] mutedetect = new CheckBox[8];
        private System.Windows.Controls.CheckBox[] mutelogging = new CheckBox[8];
        private System.Windows.Controls.CheckBox[] shortedled = new CheckBox[8];
        private System.Windows.Controls.CheckBox[] shorteddetect = new CheckBox[8];
        private System.Windows.Controls.CheckBox[] shortedlogging = new CheckBox[8];
        private System.Windows.Controls.CheckBox[] openled = new CheckBox[8];
        private System.Windows.Controls.CheckBox[] opendetect = new CheckBox[8];
        private System.Windows.Controls.CheckBox[] openlogging = new CheckBox[8];
        private System.Windows.Controls.CheckBox[] outputpilotdetectled = new CheckBox[8];
        private System.Windows.Controls.CheckBox[] outputpilotdetectdetect = new CheckBox[8];
        private System.Windows.Controls.CheckBox[] outputpilotdetectlogging = new CheckBox[8];
        private System.Windows.Controls.Label[] label = new Label[8];
        private System.Windows.Controls.RowDefinition[] row = new RowDefinition[8];
        private SupervisionChannelSection[] channelsection = new SupervisionChannelSection[8];

        /// <summary>
        /// Guards testgentype_SelectionChanged, testgenmode_SelectionChanged and
        /// testgenenable_Click. While it is false, those handlers ignore changes, so setting
        /// SelectedIndex from code does not echo a command to the device. It starts false; the Set*
        /// methods clear it around their own updates and set it true again on exit.
        /// </summary>
        private bool enable_events;

        public SupervisionWindow()
        {
            // InitializeComponent must run first, because it creates the named elements copied
            // into the arrays below.
            InitializeComponent();
            testgenlevel[0] = testgenlevel1;
            testgenlevel[1] = testgenlevel2;
            testgenlevel[2] = testgenlevel3;
            testgenlevel[3] = testgenlevel4;
            testgenlevel[4] = testgenlevel5;
            testgenlevel[5] = testgenlevel6;
            testgenlevel[6] = testgenlevel7;
            testgenlevel[7] = testgenlevel8;
            testgenenable[0] = testgenenable1;
            testgenenable[1] = testgenenable2;
            testgenenable[2] = testgenenable3;
            testgenenable[3] = testgenenable4;
            testgenenable[4] = testgenenable5;
            testgenenable[5] = testgenenable6;
            testgenenable[6] = testgenenable7;
            testgenenable[7] = testgenenable8;
            testgenlevelinV[0] = testgenlevelinV1;
            testgenlevelinV[1] = testgenlevelinV2;
            testgenlevelinV[2] = testgenlevelinV3;
            testgenlevelinV[3] = testgenlevelinV4;
            testgenlevelinV[4] = testgenlevelinV5;
            testgenlevelinV[5] = testgenlevelinV6;
            testgenlevelinV[6] = testgenlevelinV7;
            testgenlevelinV[7] = testgenlevelinV8;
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

            gpileds[0] = gpi1;
            gpileds[1] = gpi2;

            channelsection[0] = channelsection1;
            channelsection[1] = channelsection2;
            channelsection[2] = channelsection3;
            channelsection[3] = channelsection4;
            channelsection[4] = channelsection5;
            channelsection[5] = channelsection6;
            channelsection[6] = channelsection7;
            channelsection[7] = channelsection8;

            // actualstateflags and stateflags get the same shape: 56 device bytes, 8 channel
            // entries and 20 input-source entries. Each chn and src element then needs its own
            // array, because that field is null until it is assigned here.
            stateflags_.actualstateflags = new MSTATEFLAGS();
            stateflags_.actualstateflags.dev = new byte[56]; // 0; STATEFLAGSDEVNR
            stateflags_.actualstateflags.chn = new MCHANNELSSTATEFLAGS[8]; // 1; STATEFLAGSCHANNELSNR = 8
            stateflags_.actualstateflags.src = new MINPUTSOURCESTATEFLAGS[20]; // 9; STATEFLAGSINPUTSOURCENR);
            stateflags_.stateflags = new MSTATEFLAGS();
            stateflags_.stateflags.dev = new byte[56]; // 0; STATEFLAGSDEVNR
            stateflags_.stateflags.chn = new MCHANNELSSTATEFLAGS[8]; // 1; STATEFLAGSCHANNELSNR = 8
            stateflags_.stateflags.src = new MINPUTSOURCESTATEFLAGS[20]; // 9; STATEFLAGSINPUTSOURCENR);
            for (int i = 0; i < 8; i++)
            {
                stateflags_.actualstateflags.chn[i].chn = new byte[4]; // 1;
                stateflags_.stateflags.chn[i].chn = new byte[4]; // 1;
            };
            for (int i = 0; i < 20; i++)
            {
                stateflags_.actualstateflags.src[i].src = new byte[1]; // 9;
                stateflags_.stateflags.src[i].src = new byte[1]; // 9;
            };

            stateflags_.invstateflags = new MINVERTFLAGS();
            stateflags_.invstateflags.dev = new byte[7]; // STATEFLAGSDEVNR / 8 + 1);
            stateflags_.invstateflags.chn = new byte[4]; // STATEFLAGSCHANNELSNR / 8 + 1);
            stateflags_.invstateflags.src = new byte[1]; // STATEFLAGSINPUTSOURCENR / 8 + 1);

            globalcheck_.globalcheck = new MGLOBALCHECK();

        }

        /// <summary>
        /// Shows the first nrofchannels channels and hides the rest. nrofchannels must be at most
        /// 8, since every loop indexes the 8-element arrays. For a TGX device, labels and section
        /// titles come from the uppercased tgx label lists. Otherwise each visible section gets
        /// AddIpxEntries, which runs again every time this method is called.
        /// </summary>
        public void setNrOfChannels()
        {
            if (globaldevicedata.tgx)
            {
                for (int i = 0; i < globaldevicedata.nrofchannels; i++)
                {
                    this.label[i].Content = globaldevicedata.tgxchannelshortlabel[i].ToUpper();
                    this.channelsection[i].Title = globaldevicedata.tgxchannellabel[i].ToUpper();
                    this.channelsection[i].Visibility = Visibility.Visible;
                };
            }
            else
            {
                for (int i = 0; i < globaldevicedata.nrofchannels; i++)
                {
                    this.channelsection[i].Visibility =  Visibility.Visible;
                    this.channelsection[i].AddIpxEntries();
                };
            };
            // Unused channels' test generator controls are Collapsed, so their grid space closes
            // up, while their channel sections are only Hidden and keep their layout space. With 4
            // channels, indices 4 to 7 are affected.
            for (int i = globaldevicedata.nrofchannels; i < 8; i++)
            {
                this.label[i].Visibility = this.testgenenable[i].Visibility = this.testgenlevel[i].Visibility = this.testgenlevelinV[i].Visibility = Visibility.Collapsed;
                this.channelsection[i].Visibility = Visibility.Hidden;
            };
            this.devicesection.setTGX(globaldevicedata.tgx);

            // Applies the stored advanced flag to every section and syncs the toggle button's
            // IsChecked to it, without going through advanced_Click.
            this.setAdvanced(globaldevicedata.advanced);
            this.advancedbtnctrl.IsChecked = globaldevicedata.advanced;

        }


        /// <summary>
        /// Hands the same DEVICE reference to every child section before filling the controls, so
        /// later writes by any holder are visible to all of them. This loop covers all 8 channel
        /// sections, not only the visible ones.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            this.devicesection.globaldevicedata = this.globaldevicedata;
            this.externalsection.globaldevicedata = this.globaldevicedata;
            for (int i = 0; i < this.channelsection.Length; i++)
                this.channelsection[i].globaldevicedata = this.globaldevicedata;
            this.SetSupervisionParameter();
            enable_events = true;
        }

        /// <summary>
        /// When the control becomes visible, re-applies the last state flags and global-check data
        /// so the child sections show whatever was pushed while hidden. Becoming hidden does
        /// nothing.
        /// </summary>
        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue)
            {
                this.setStateFlags(ref stateflags_);
                this.setGlobalCheck(ref globalcheck_);
            };
        }

        /// <summary>
        /// Copies the device-wide generator settings (sine frequency, mode, post, mix) plus channel
        /// c's level and enable flag into testgen. Callers must update globaldevicedata first.
        /// Handlers that change only device-wide settings pass 0, so the level and enable sent with
        /// them are channel 0's.
        /// </summary>
        private void UpdateTestgenStruct(int c)
        {
            this.testgen.freq = globaldevicedata.devicesetting.generator_sine_freq;
            this.testgen.type = globaldevicedata.devicesetting.generator_mode;
            this.testgen.post = globaldevicedata.devicesetting.generator_post;
            this.testgen.mix = globaldevicedata.devicesetting.generator_mix;
            this.testgen.gain = globaldevicedata.devicesetting.oc[c].generator_level;
            this.testgen.enable = globaldevicedata.devicesetting.oc[c].generator_enable;
        }


        /// <summary>
        /// When online, the GPI LEDs follow bits 0 and 1 of the device gpi reading, and each GPO
        /// indicator turns red when its gpo bit is set and blue otherwise. The GPO toggles mirror
        /// the two top bits of gposwtch. When offline, only the GPI LED style changes; checked
        /// states and the GPO controls keep their last values.
        /// </summary>
        private void SetGPIO()
        {
            if (globaldevicedata != null && globaldevicedata.supervision.online != 0)
            {
                this.gpi1.Style = this.gpi2.Style = (System.Windows.Style)this.FindResource("RedGreenLedCheckBoxStyle");
                this.gpi1.IsChecked = (BIT.getonebit(ref globaldevicedata.supermeter_reading.device.gpi, 0) == true);
                this.gpi2.IsChecked = (BIT.getonebit(ref globaldevicedata.supermeter_reading.device.gpi, 1) == true);
                this.rgpo1.Fill = BIT.getonebit(ref globaldevicedata.supermeter_reading.device.gpo, 0) ? new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Red) : new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Blue);
                this.rgpo2.Fill = BIT.getonebit(ref globaldevicedata.supermeter_reading.device.gpo, 1) ? new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Red) : new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Blue);
                // Bit 31 (0x80000000) and bit 30 (0x40000000) are the bits gpo_Click writes for
                // Tag 0 and Tag 1.
                this.gpo1.IsChecked = (globaldevicedata.supervision.gposwtch & 0x80000000L) == 0 ? false : true;
                this.gpo2.IsChecked = (globaldevicedata.supervision.gposwtch & 0x40000000) == 0 ? false : true;
            }
            else
            {
                this.gpi1.Style = (System.Windows.Style)this.FindResource("OfflineLedCheckBoxStyle");
                this.gpi2.Style = (System.Windows.Style)this.FindResource("OfflineLedCheckBoxStyle");
            };
        }

        /// <summary>
        /// Any non-zero supervision.online counts as online. The state goes to all 8 channel
        /// sections regardless of nrofchannels, and the hold LED switches between the offline and
        /// red-green styles.
        /// </summary>
        private void SetOnline()
        {
            Boolean online = globaldevicedata.supervision.online == 0 ? false : true;
            this.devicesection.setOnline(online);
            this.externalsection.setOnline(online);
            for (int i = 0; i < 8; i++)
                this.channelsection[i].setOnline(online);
            this.holdledctrl.Style = (Style)this.FindResource(online==false?"OfflineLedCheckBoxStyle":"RedGreenLedCheckBoxStyle");
        }

        /// <summary>
        /// Caches the data for the next visibility change and forwards it to the device and
        /// external sections only; channel sections do not receive it.
        /// </summary>
        public void setGlobalCheck(ref MGLOBALCHECK_DATA data)
        {
            globalcheck_ = data;
            this.devicesection.setGlobalCheck(ref data);
            this.externalsection.setGlobalCheck(ref data);
        }

        /// <summary>
        /// Caches the flags, drives the hold LED from bit 0 of actualstateflags.dev and the hold
        /// check box from bit 0 of stateflags.dev, then forwards to the device, external and first
        /// nrofchannels channel sections. detect_Click calls this after changing that same bit, so
        /// the check box is redrawn from the flags rather than left as clicked.
        /// </summary>
        public void setStateFlags(ref MSTATEFLAGS_DATA data)
        {
            stateflags_ = data;
            this.holdledctrl.IsChecked = BIT.getonebit(ref stateflags_.actualstateflags.dev, 0);
            this.holdcheckctrl.IsChecked = BIT.getonebit(ref stateflags_.stateflags.dev, 0);
            this.devicesection.setStateFlags(ref stateflags_);
            this.externalsection.setStateFlags(ref stateflags_);
            for (int i = 0; i < globaldevicedata.nrofchannels; i++)
                this.channelsection[i].setStateFlags(ref stateflags_);
        }

        private void SetDeviceConfigFlags(ref byte[] flags, ref byte[] detect)
        {
        }

        private void SetInputFlags(int c, ref byte[] flags, ref byte[] detect)
        {
        }

        /// <summary>
        /// Does nothing when the channel's protectdetect entry is null. The logging bit read here
        /// (7 for channel 0, 14 otherwise) is the bit logging_Click writes for code 14.
        /// </summary>
        private void SetInputConfigFlags(int c, ref byte[] flags, ref byte[] detect)
        {
            if (this.protectdetect[c] == null)
                return;
            this.inputpilotdetectdetect[c].IsChecked = BIT.getonebit(ref detect, 0);
            this.inputpilotdetectlogging[c].IsChecked = BIT.getonebit(ref globaldevicedata.supervision.logging, c==0 ? 7 : 14);
        }

        /// <summary>
        /// Returns early unless the channel's protectdetect entry is set. When online, each LED
        /// takes one bit of the channel's supermeter output stateflags: 8 for protect, 5 for mute,
        /// 12 for shorted, 13 for open and 14 for output pilot. When offline, all five switch to
        /// the offline style and are cleared.
        /// </summary>
        private void SetOutputFlags(int c, ref byte[] flags, ref byte[] detect)
        {
            if (this.protectdetect[c] == null)
                return;
            // lamps
            if (globaldevicedata.supervision.online != 0)
            {
                this.protectled[c].Style = this.muteled[c].Style = this.shortedled[c].Style = this.openled[c].Style = this.outputpilotdetectled[c].Style =
                                        (Style)this.FindResource("RedGreenLedCheckBoxStyle");
                this.protectled[c].IsChecked = BIT.getonebit(ref globaldevicedata.supermeter_reading.output[c].stateflags, 8);
                this.muteled[c].IsChecked = BIT.getonebit(ref globaldevicedata.supermeter_reading.output[c].stateflags, 5);
                this.shortedled[c].IsChecked = BIT.getonebit(ref globaldevicedata.supermeter_reading.output[c].stateflags, 12);
                this.openled[c].IsChecked = BIT.getonebit(ref globaldevicedata.supermeter_reading.output[c].stateflags, 13);
                this.outputpilotdetectled[c].IsChecked = BIT.getonebit(ref globaldevicedata.supermeter_reading.output[c].stateflags, 14);
            }
            else
            {
                this.protectled[c].Style = this.muteled[c].Style = this.shortedled[c].Style = this.openled[c].Style = this.outputpilotdetectled[c].Style =
                                            (Style)this.FindResource("OfflineLedCheckBoxStyle");
                this.protectled[c].IsChecked = this.muteled[c].IsChecked = this.shortedled[c].IsChecked = this.openled[c].IsChecked = this.outputpilotdetectled[c].IsChecked = false;
            };
        }

        private void SetOutputConfigFlags(int c, ref byte[] flags, ref byte[] detect)
        {
        }

        private void SetAmplifierFlag()
        {
        }

        private void SetAmplifierConfigFlag()
        {
        }

        private void SetCollectConfigFlag()
        {
        }


        /// <summary>
        /// Index 2 is the only testgentype selection that enables the frequency control;
        /// testgentype_SelectionChanged applies the same rule to user changes.
        /// </summary>
        private void SetTestgenType(Byte idx)
        {
            enable_events = false;
            this.testgentype.SelectedIndex = idx;
            this.EnableFreqControl(this.testgentype.SelectedIndex == 2);
            enable_events = true;
        }

        /// <summary>
        /// Packs the two flags into the mode index: post adds 2 and mix adds 1. Post without mix
        /// selects 2, and both together select 3. testgenmode_SelectionChanged decodes the same
        /// bits.
        /// </summary>
        private void SetTestgenMode(Boolean post, Boolean mix)
        {
            enable_events = false;
            int idx = (post == true ? 2 : 0) + (mix == true ? 1 : 0);
            this.testgenmode.SelectedIndex = idx;
            enable_events = true;
        }



        /// <summary>
        /// Redraws the test generator controls from devicesetting, touching only the first
        /// nrofchannels level and enable controls. The helpers write each value back into
        /// devicesetting, which leaves it unchanged here.
        /// </summary>
        public void SetTestgenParameter()
        {
            SetTestgenType(globaldevicedata.devicesetting.generator_mode);
            SetTestgenMode(globaldevicedata.devicesetting.generator_post, globaldevicedata.devicesetting.generator_mix);
            SetTestgenFreq(globaldevicedata.devicesetting.generator_sine_freq);
            for (int i = 0; i < globaldevicedata.nrofchannels; i++)
            {
                SetTestgenLevel(i, globaldevicedata.devicesetting.oc[i].generator_level);
                SetTestgenEnable(i, globaldevicedata.devicesetting.oc[i].generator_enable);
            };
        }

        public void SetConfigurationParameter(ref MCONFIGURATIONDLGDATA configuration)
        {
            enable_events = false;
            // The label is rewritten only when the incoming uptime differs from the one held in
            // globaldevicedata.configuration.
            if (globaldevicedata.configuration.uptime != configuration.uptime)
            {
                // Splits seconds into days, hours, minutes and seconds. For 90061: sec is 1
                // leaving 1501 minutes, min is 1 leaving 25 hours, hour is 1 leaving 1 day, shown
                // as "1d 01h 01m 01s". D02 pads each part to two digits.
                Int64 uptime = (Int64)configuration.uptime;
                Int64 sec = uptime % 60; uptime = (uptime - sec) / 60;
                Int64 min = uptime % 60; uptime = (uptime - min) / 60;
                Int64 hour = uptime % 24; uptime = (uptime - hour) / 24;
                Int64 days = uptime;
                this.uptimelabel.Content = days.ToString() + "d " + hour.ToString("D02") + "h " + min.ToString("D02")+ "m " + sec.ToString("D02") + "s";
                
            };
            enable_events = true;
        }

        /// <summary>
        /// Refreshes the live-reading side: GPIO, online styles and output LEDs. The output loop
        /// covers all 8 channels, but SetOutputFlags only runs where protectdetect is set.
        /// </summary>
        public void SetSupermeterParameter()
        {
            enable_events = false;
            this.SetGPIO();
            this.SetOnline();
            this.SetAmplifierFlag();
            this.SetCollectConfigFlag();
            for (int i = 0; i < 8; i++)
            {
                if (this.protectdetect[i] != null)
                    this.SetOutputFlags(i, ref globaldevicedata.supermeter_reading.output[i].stateflags, ref globaldevicedata.supervision.outputdetect[i].flags);
            };
            enable_events = true;
        }

        /// <summary>
        /// Fills the settings side: test generator, GPIO and, for each of the first nrofchannels
        /// channels, its section's pilot tone level, pilot enable and EOL thresholds.
        /// UserControl_Loaded calls this before any user edit.
        /// </summary>
        public void SetSupervisionParameter()
        {
            enable_events = false;
            this.SetTestgenParameter();
            this.SetGPIO();
            this.SetDeviceConfigFlags(ref globaldevicedata.supermeter_reading.device.stateflag, ref globaldevicedata.supervision.devicedetect);
            this.SetAmplifierConfigFlag();
            this.SetCollectConfigFlag();
            for (int i = 0; i < globaldevicedata.nrofchannels; i++)
            {
                this.channelsection[i].SetPilottoneLevel(globaldevicedata.devicesetting.oc[i].pilotgenerator_level);
                this.channelsection[i].SetPilottoneEnable(globaldevicedata.devicesetting.oc[i].pilotgenerator_enable);
                this.channelsection[i].SetEolthresholds(globaldevicedata.devicesetting.oc[i].eolloadrange);
            };
            this.SetHeadroom();
            enable_events = true;
        }

        public void SetHeadroom()
        {
        }

        private void SetTestgenEnable(int c, Boolean enable)
        {
            enable_events = false;
            this.testgenenable[c].IsChecked = enable;
            enable_events = true;
        }

        /// <summary>
        /// freq both formats the text and writes f into generator_sine_freq.
        /// </summary>
        private void SetTestgenFreq(float f)
        {
            enable_events = false;
            this.freq(ref this.testgenfreq, ref globaldevicedata.devicesetting.generator_sine_freq, f);
            enable_events = true;
        }

        /// <summary>
        /// Shows the level twice, in dBu and in volts. For f = 0 the texts are "0 dBu" and "0.775
        /// V"; for f = -6 they are "-6.0 dBu" and "0.388 V".
        /// </summary>
        private void SetTestgenLevel(int chan, float f)
        {
            enable_events = false;
            this.gain(ref this.testgenlevel[chan], ref globaldevicedata.devicesetting.oc[chan].generator_level, f);
            this.gaininV(ref this.testgenlevelinV[chan], (float)a_DBu2V(globaldevicedata.devicesetting.oc[chan].generator_level), (float)a_DBu2V(f));
            enable_events = true;
        }


        /// <summary>
        /// A disabled frequency control is also dimmed to 40% opacity.
        /// </summary>
        private void EnableFreqControl(bool b)
        {
            this.testgenfreq.IsEnabled = b;
            this.testgenfreq.Opacity = b == true ? 1 : 0.4;
        }

        /// <summary>
        /// Stores the selected index as generator_mode, sends it with TESTGENTYPE when hdev is
        /// non-zero, and enables the frequency field only for index 2. The mode is stored even when
        /// hdev is 0.
        /// </summary>
        private void testgentype_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (this.enable_events == true)
            {
                globaldevicedata.devicesetting.generator_mode = (byte)testgentype.SelectedIndex;
                if (globaldevicedata.hdev != 0)
                {
                    UpdateTestgenStruct(0);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGENTYPE, 0, 0, ref testgen);
                };
                EnableFreqControl(this.testgentype.SelectedIndex == 2);
            };
        }

        private void testgenmode_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (this.enable_events == true)
            {
                // Bit 1 of the index is post and bit 0 is mix: index 3 sets both, index 1 sets mix
                // only.
                bool post = (this.testgenmode.SelectedIndex & 2) == 0 ? false : true;
                bool mix = (this.testgenmode.SelectedIndex & 1) == 0 ? false : true;
                globaldevicedata.devicesetting.generator_mix = mix;
                globaldevicedata.devicesetting.generator_post = post;
                if (globaldevicedata.hdev != 0)
                {
                    UpdateTestgenStruct(0);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGENMODE, 0, 0, ref testgen);
                };
            };
        }

        /// <summary>
        /// Rounds both temperatures to whole degrees and shows the larger: 41.6 and 39.2 become 42
        /// and 39, and the text reads "42 ° C". Math.Round uses banker's rounding here, so 40.5
        /// rounds to 40.
        /// </summary>
        private void headroom(ref QuasaRel.UpDownControl control, ref float p1, ref float p2)
        {
            float fp1 = (float)Math.Round((float)p1, 0);
            float fp2 = (float)Math.Round((float)p2, 0);
            string s = ((fp1 > fp2 ? fp1 : fp2).ToString(CultureInfo.InvariantCulture)) + " ° C";
            control.Text = s;
        }

        /// <summary>
        /// Writes fval into the referenced setting and shows it with one decimal and an explicit
        /// sign: 3 shows "+3.0 dBu", -12.5 shows "-12.5 dBu", and 0 uses the third format section
        /// and shows "0 dBu". Callers rely on this write, because UpdateTestgenStruct reads the
        /// setting afterwards.
        /// </summary>
        private void gain(ref QuasaRel.UpDownControl control, ref float parameter, float fval)
        {
            parameter = fval;
            string s = parameter.ToString("+0.0;-0.0;0", (IFormatProvider)CultureInfo.InvariantCulture) + " dBu";
            control.Text = s;
        }

        /// <summary>
        /// Shows fval in volts with three decimals, so 2.4507 reads "2.451 V". The second argument
        /// is replaced by fval, so only the third argument decides the text.
        /// </summary>
        private void gaininV(ref QuasaRel.UpDownControl control, float parameter, float fval)
        {
            parameter = fval;
            string s = parameter.ToString("F03", (IFormatProvider)CultureInfo.InvariantCulture) + " V";
            control.Text = s;
        }

        /// <summary>
        /// Rounds to whole hertz and uses kHz only for exact thousands: 2000 shows "2 kHz", 2500
        /// shows "2500 Hz" and 440 shows "440 Hz". A value of 0 also passes the modulo test and
        /// shows "0 kHz". The unrounded fval is what gets stored.
        /// </summary>
        private void freq(ref QuasaRel.UpDownControl control, ref float parameter, float fval)
        {  
            int f = (int)(fval + 0.5f);
            parameter = fval;
            int k = 0;
            if (f % 1000 == 0)
            {
                f /= 1000;
                k = 1;
            };
            string s = f.ToString(CultureInfo.InvariantCulture);
            if (k == 1)
                s += " kHz";
            else
                s += " Hz";
            control.Text = s;
        }


        /// <summary>
        /// Redraws the text from the stored frequency, discarding what was typed.
        /// </summary>
        private void testgenfreq_ValueCancelled(object sender, RoutedEventArgs e)
        {
            this.freq(ref this.testgenfreq, ref globaldevicedata.devicesetting.generator_sine_freq, globaldevicedata.devicesetting.generator_sine_freq);
        }

        /// <summary>
        /// Parses the typed text, clamps it to 20 to 20000 Hz, stores and redisplays it, then sends
        /// TESTGENFREQ. For example, "25k" gives 25000, is clamped to 20000 and shows "20 kHz". If
        /// parsing fails, the stored value is shown again and nothing is sent.
        /// </summary>
        private void testgenfreq_ValueChanged(object sender, RoutedEventArgs e)
        {
            int ival;
            string s = this.testgenfreq.Text;
            if (GetFreqFromString(ref s, out ival) == true)
            {
                if (ival < 20)
                    ival = 20;
                else if (ival > 20000)
                    ival = 20000;
                this.freq(ref this.testgenfreq, ref globaldevicedata.devicesetting.generator_sine_freq, ival);
                if (globaldevicedata.hdev != 0)
                {
                    UpdateTestgenStruct(0);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGENFREQ, 0, 0, ref testgen);
                };
            }
            else
                this.freq(ref this.testgenfreq, ref globaldevicedata.devicesetting.generator_sine_freq, globaldevicedata.devicesetting.generator_sine_freq);
        }

        /// <summary>
        /// Steps by a whole kHz when the current value is an exact multiple of 1000, and by 1 Hz
        /// otherwise. So 2000 goes to 3000, 440 to 441, and 20000 to 21000, which is clamped back
        /// to 20000.
        /// </summary>
        private void testgenfreq_ValueUp(object sender, RoutedEventArgs e)
        {
            int ival;
            string s = this.testgenfreq.Text;
            if (GetFreqFromString(ref s, out ival) == true)
            {
                if (ival % 1000 == 0)
                    ival += 1000;
                else
                    ival += 1;
                if (ival < 20)
                    ival = 20;
                else if (ival > 20000)
                    ival = 20000;
                this.freq(ref this.testgenfreq, ref globaldevicedata.devicesetting.generator_sine_freq, ival);
                if (globaldevicedata.hdev != 0)
                {
                    for (int i = 0; i < globaldevicedata.nrofchannels; i++)
                    {
                        UpdateTestgenStruct(0);
                        fnPtrCommand(globaldevicedata.hdev, CMD.TESTGENFREQ, 0, 0, ref testgen);
                    };
                };
            }
            else
                this.freq(ref this.testgenfreq, ref globaldevicedata.devicesetting.generator_sine_freq, globaldevicedata.devicesetting.generator_sine_freq);
        }

        /// <summary>
        /// Steps down by 1000 only from multiples above 1000. So 2000 goes to 1000 but 1000 goes to
        /// 999, 440 goes to 439, and 20 goes to 19, which is clamped back to 20.
        /// </summary>
        private void testgenfreq_ValueDown(object sender, RoutedEventArgs e)
        {
            int ival;
            string s = this.testgenfreq.Text;
            if (GetFreqFromString(ref s, out ival) == true)
            {
                if (ival % 1000 == 0 && ival > 1000)
                    ival -= 1000;
                else
                    ival -= 1;
                if (ival < 20)
                    ival = 20;
                else if (ival > 20000)
                    ival = 20000;
                this.freq(ref this.testgenfreq, ref globaldevicedata.devicesetting.generator_sine_freq, ival);
                if (globaldevicedata.hdev != 0)
                {
                    UpdateTestgenStruct(0);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGENFREQ, 0, 0, ref testgen);
                };
            }
            else
                this.freq(ref this.testgenfreq, ref globaldevicedata.devicesetting.generator_sine_freq, globaldevicedata.devicesetting.generator_sine_freq);
        }


        /// <summary>
        /// Converts dBu to volts with 0 dBu = 0.775 V: 10 dBu gives about 2.4508 V and -20 dBu
        /// gives 0.0775 V.
        /// </summary>
        private double a_DBu2V(double fval)
        {
            return Math.Pow(10, fval / 20) * 0.775;
        }


        /// <summary>
        /// Inverse of a_DBu2V: 0.775 V gives 0 and 0.001 V gives about -57.8 dBu. Math.Log10
        /// returns negative infinity for 0 and NaN for negative input, which is why callers clamp
        /// to 0.001 V first.
        /// </summary>
        private double a_V2DBu(double fval)
        {
            return Math.Log10(fval / 0.775) * 20;
        }


        /// <summary>
        /// The channel comes from the sender's Tag, which must parse as an integer from 0 to 7.
        /// Both the dBu and the volt fields are redrawn from the stored level.
        /// </summary>
        private void testgenlevel_ValueCancelled(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;
            int c = int.Parse(control.Tag.ToString());
            this.gain(ref control, ref globaldevicedata.devicesetting.oc[c].generator_level, globaldevicedata.devicesetting.oc[c].generator_level);
            this.gaininV(ref this.testgenlevelinV[c], (float)a_DBu2V(globaldevicedata.devicesetting.oc[c].generator_level), (float)a_DBu2V(globaldevicedata.devicesetting.oc[c].generator_level));
        }

        /// <summary>
        /// Clamps the typed dBu value to -60 through MAX_TESTGENLEVEL, stores it through gain,
        /// updates the volt field and sends TESTGEN for channel c. "+15 dBu" becomes 10 and shows
        /// "+10.0 dBu" and "2.451 V". On a parse failure, both fields are redrawn from the stored
        /// level.
        /// </summary>
        private void testgenlevel_ValueChanged(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;
            int c = int.Parse(control.Tag.ToString());
            float fval;
            string s = control.Text;
            if (GetFloatFromString(ref s, out fval))
            {
                if (fval < -60)
                    fval = -60;
                else if (fval > this.MAX_TESTGENLEVEL)
                    fval = this.MAX_TESTGENLEVEL;
                this.gain(ref this.testgenlevel[c], ref globaldevicedata.devicesetting.oc[c].generator_level, fval);
                this.gaininV(ref this.testgenlevelinV[c], (float)a_DBu2V(globaldevicedata.devicesetting.oc[c].generator_level), (float)a_DBu2V(fval));
                if (globaldevicedata.hdev != 0)
                {
                    this.UpdateTestgenStruct(c);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, c, 0, ref testgen);
                };
            }
            else
            {
                this.gain(ref control, ref globaldevicedata.devicesetting.oc[c].generator_level, globaldevicedata.devicesetting.oc[c].generator_level);
                this.gaininV(ref this.testgenlevelinV[c], (float)a_DBu2V(globaldevicedata.devicesetting.oc[c].generator_level), (float)a_DBu2V(globaldevicedata.devicesetting.oc[c].generator_level));
            };
        }

        /// <summary>
        /// Follows the same path as the ValueChanged handler after adding 1 dB to the parsed text;
        /// from 9.5 the result 10.5 is clamped to 10.
        /// </summary>
        private void testgenlevel_ValueUp(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;
            int c = int.Parse(control.Tag.ToString());
            float fval;
            string s = control.Text;
            if (GetFloatFromString(ref s, out fval))
            {
                fval += 1;
                if (fval < -60)
                    fval = -60;
                else if (fval > this.MAX_TESTGENLEVEL)
                    fval = this.MAX_TESTGENLEVEL;
                this.gain(ref control, ref globaldevicedata.devicesetting.oc[c].generator_level, fval);
                this.gaininV(ref this.testgenlevelinV[c], (float)a_DBu2V(globaldevicedata.devicesetting.oc[c].generator_level), (float)a_DBu2V(fval));
                if (globaldevicedata.hdev != 0)
                {
                    this.UpdateTestgenStruct(c);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, c, 0, ref testgen);
                };
            }
            else
            {
                this.gain(ref control, ref globaldevicedata.devicesetting.oc[c].generator_level, globaldevicedata.devicesetting.oc[c].generator_level);
                this.gaininV(ref this.testgenlevelinV[c], (float)a_DBu2V(globaldevicedata.devicesetting.oc[c].generator_level), (float)a_DBu2V(globaldevicedata.devicesetting.oc[c].generator_level));
            };
        }

        /// <summary>
        /// Subtracts 1 dB before clamping, so -59.5 becomes -60.5 and is clamped to -60.
        /// </summary>
        private void testgenlevel_ValueDown(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;
            int c = int.Parse(control.Tag.ToString());
            float fval;
            string s = control.Text;
            if (GetFloatFromString(ref s, out fval))
            {
                fval -= 1;
                if (fval < -60)
                    fval = -60;
                else if (fval > this.MAX_TESTGENLEVEL)
                    fval = this.MAX_TESTGENLEVEL;
                this.gain(ref control, ref globaldevicedata.devicesetting.oc[c].generator_level, fval);
                this.gaininV(ref this.testgenlevelinV[c], (float)a_DBu2V(globaldevicedata.devicesetting.oc[c].generator_level), (float)a_DBu2V(fval));
                if (globaldevicedata.hdev != 0)
                {
                    this.UpdateTestgenStruct(c);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, c, 0, ref testgen);
                };
            }
            else
            {
                this.gain(ref control, ref globaldevicedata.devicesetting.oc[c].generator_level, globaldevicedata.devicesetting.oc[c].generator_level);
                this.gaininV(ref this.testgenlevelinV[c], (float)a_DBu2V(globaldevicedata.devicesetting.oc[c].generator_level), (float)a_DBu2V(globaldevicedata.devicesetting.oc[c].generator_level));
            };
        }


        /// <summary>
        /// Redraws both fields from the stored dBu level; the voltage is never stored, only derived
        /// from it.
        /// </summary>
        private void testgenlevelinV_ValueCancelled(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;
            int c = int.Parse(control.Tag.ToString());
            this.gain(ref this.testgenlevel[c], ref globaldevicedata.devicesetting.oc[c].generator_level, globaldevicedata.devicesetting.oc[c].generator_level);
            this.gaininV(ref control, (float)a_DBu2V(globaldevicedata.devicesetting.oc[c].generator_level), (float)a_DBu2V(globaldevicedata.devicesetting.oc[c].generator_level));
        }

        /// <summary>
        /// Clamps the typed voltage to 0.001 through MAX_TESTGENLEVELINV and converts it to dBu,
        /// which is stored and sent; the volt text is then recomputed from it. Typing "0.5" stores
        /// about -3.8 dBu and shows "0.500 V". Typing "0" is raised to 0.001 V, about -57.8 dBu.
        /// </summary>
        private void testgenlevelinV_ValueChanged(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;
            int c = int.Parse(control.Tag.ToString());
            float fval;
            string s = control.Text;
            if (GetFloatFromString(ref s, out fval))
            {
                if (fval < 0.001)
                    fval = 0.001f;
                else if (fval > this.MAX_TESTGENLEVELINV)
                    fval = this.MAX_TESTGENLEVELINV;
                fval = (float)a_V2DBu(fval);
                this.gain(ref testgenlevel[c], ref globaldevicedata.devicesetting.oc[c].generator_level, fval);
                this.gaininV(ref control, (float)a_DBu2V(globaldevicedata.devicesetting.oc[c].generator_level), (float)a_DBu2V(fval));
                if (globaldevicedata.hdev != 0)
                {
                    this.UpdateTestgenStruct(c);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, c, 0, ref testgen);
                };
            }
            else
            {
                this.gain(ref testgenlevel[c], ref globaldevicedata.devicesetting.oc[c].generator_level, globaldevicedata.devicesetting.oc[c].generator_level);
                this.gaininV(ref control, (float)a_DBu2V(globaldevicedata.devicesetting.oc[c].generator_level), (float)a_DBu2V(globaldevicedata.devicesetting.oc[c].generator_level));
            };
        }

        /// <summary>
        /// Adds 0.01 V before clamping, so 0.495 V becomes 0.505 V; the dBu equivalent is what gets
        /// stored and sent.
        /// </summary>
        private void testgenlevelinV_ValueUp(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;
            int c = int.Parse(control.Tag.ToString());
            float fval;
            string s = control.Text;
            if (GetFloatFromString(ref s, out fval))
            {
                fval += 0.01f;
                if (fval < 0.001)
                    fval = 0.001f;
                else if (fval > this.MAX_TESTGENLEVELINV)
                    fval = this.MAX_TESTGENLEVELINV;
                fval = (float)a_V2DBu(fval);
                this.gain(ref testgenlevel[c], ref globaldevicedata.devicesetting.oc[c].generator_level, fval);
                this.gaininV(ref control, (float)a_DBu2V(globaldevicedata.devicesetting.oc[c].generator_level), (float)a_DBu2V(fval));
                if (globaldevicedata.hdev != 0)
                {
                    this.UpdateTestgenStruct(c);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, c, 0, ref testgen);
                };
            }
            else
            {
                this.gain(ref testgenlevel[c], ref globaldevicedata.devicesetting.oc[c].generator_level, globaldevicedata.devicesetting.oc[c].generator_level);
                this.gaininV(ref control, (float)a_DBu2V(globaldevicedata.devicesetting.oc[c].generator_level), (float)a_DBu2V(globaldevicedata.devicesetting.oc[c].generator_level));
            };
        }

        /// <summary>
        /// Subtracts 0.01 V. A result below 0.001 V, such as 0.005 going to -0.005, is raised to
        /// 0.001 V before the logarithm, and so is NaN.
        /// </summary>
        private void testgenlevelinV_ValueDown(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;
            int c = int.Parse(control.Tag.ToString());
            float fval;
            string s = control.Text;
            if (GetFloatFromString(ref s, out fval))
            {
                fval -= 0.01f;
                if (fval < 0.001 || float.IsNaN(fval))
                    fval = 0.001f;
                else if (fval > this.MAX_TESTGENLEVELINV)
                    fval = this.MAX_TESTGENLEVELINV;
                fval = (float)a_V2DBu(fval);
                this.gain(ref testgenlevel[c], ref globaldevicedata.devicesetting.oc[c].generator_level, fval);
                this.gaininV(ref control, (float)a_DBu2V(globaldevicedata.devicesetting.oc[c].generator_level), (float)a_DBu2V(fval));
                if (globaldevicedata.hdev != 0)
                {
                    this.UpdateTestgenStruct(c);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, c, 0, ref testgen);
                };
            }
            else
            {
                this.gain(ref testgenlevel[c], ref globaldevicedata.devicesetting.oc[c].generator_level, globaldevicedata.devicesetting.oc[c].generator_level);
                this.gaininV(ref control, (float)a_DBu2V(globaldevicedata.devicesetting.oc[c].generator_level), (float)a_DBu2V(globaldevicedata.devicesetting.oc[c].generator_level));
            };
        }


        private void headroom_ValueCancelled(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl control = sender as QuasaRel.UpDownControl;
            int c = int.Parse(control.Tag.ToString());
        }

        private void headroom_ValueChanged(object sender, RoutedEventArgs e)
        {
        }

        private void headroom_ValueUp(object sender, RoutedEventArgs e)
        {
        }

        private void headroom_ValueDown(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Builds a fresh MSTATEFLAGS with every array allocated and zeroed, sets only bit 0 of
        /// dev, and sends it with CLRSTATEFLAGS when hdev is non-zero. Nothing local changes; the
        /// displayed flags update only when new data arrives through setStateFlags.
        /// </summary>
        private void clear_Click(object sender, RoutedEventArgs e)
        {
            MSTATEFLAGS clear = new MSTATEFLAGS();
            clear.dev = new byte[7]; // STATEFLAGSDEVNR / 8 + 1);
            clear.src = new MINPUTSOURCESTATEFLAGS[20]; // STATEFLAGSINPUTSOURCENR);
            for (int i = 0; i < 20; i++)
                clear.src[i].src = new byte[1]; // STATEFLAGSINPUTSOURCENR / 8 + 1);
            clear.chn = new MCHANNELSSTATEFLAGS[8]; // STATEFLAGSCHANNELSNR);
            for (int i = 0; i < 8; i++)
                clear.chn[i].chn = new byte[4]; // STATEFLAGSCHANNELSNR / 8 + 1);
            BIT.setonebit(ref clear.dev, 0, true); // supervision  counter declare-ack
            if (globaldevicedata.hdev != 0)
                fnPtrCommand(globaldevicedata.hdev, CMD.CLRSTATEFLAGS, 0, 0, ref clear);
        }


        /// <summary>
        /// Stores the toggle state in channel c's generator_enable, counting a null IsChecked as
        /// off, and sends that channel's full generator settings with TESTGEN.
        /// </summary>
        private void testgenenable_Click(object sender, RoutedEventArgs e)
        {
            int c = int.Parse((sender as ToggleButton).Tag.ToString());
            if (this.enable_events == true)
            {
                globaldevicedata.devicesetting.oc[c].generator_enable = this.testgenenable[c].IsChecked == true ? true : false;
                if (globaldevicedata.hdev != 0)
                {
                    this.UpdateTestgenStruct(c);
                    fnPtrCommand(globaldevicedata.hdev, CMD.TESTGEN, c, 0, ref testgen);
                };
            };
        }

        /// <summary>
        /// Whichever check box raised the event, only bit 0 of stateflags.dev is written. The whole
        /// MSTATEFLAGS_DATA is sent with STATEFLAGS_DATA, then setStateFlags redraws the hold
        /// controls and child sections from it.
        /// </summary>
        private void detect_Click(object sender, RoutedEventArgs e)
        {
            System.Windows.Controls.CheckBox clicked = sender as CheckBox;

            BIT.setonebit(ref stateflags_.stateflags.dev, 0, clicked.IsChecked == true ? true : false);
            if (globaldevicedata.hdev != 0)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.STATEFLAGS_DATA, 0, 0, ref stateflags_);
            };
            this.setStateFlags(ref stateflags_);
        }

        /// <summary>
        /// The Tag packs channel and code as channel * 100 + code: Tag 114 gives c = 1 and code 14,
        /// setting logging bit 14, while Tag 14 gives c = 0 and bit 7. Codes 0, 1 and 30 ignore the
        /// channel, and code 1 sets both bits 9 and 16. An unlisted code changes no bit, yet the
        /// supervision structure is still sent.
        /// </summary>
        private void logging_Click(object sender, RoutedEventArgs e)
        {
            System.Windows.Controls.CheckBox checkbox = sender as CheckBox;
            int s = int.Parse(checkbox.Tag.ToString());
            int c = s / 100; s = s % 100;
            bool val = checkbox.IsChecked == true ? true : false;
            switch (s)
            {
                case 0:
                    BIT.setonebit(ref globaldevicedata.supervision.logging, 0, val);
                    break;
                case 1:
                    BIT.setonebit(ref globaldevicedata.supervision.logging, 9, val);
                    BIT.setonebit(ref globaldevicedata.supervision.logging, 16, val);
                    break;
                case 10:
                    BIT.setonebit(ref globaldevicedata.supervision.logging, c == 0 ? 3 : 10, val);
                    break;
                case 11:
                    BIT.setonebit(ref globaldevicedata.supervision.logging, c == 0 ? 4 : 11, val);
                    break;
                case 12:
                    BIT.setonebit(ref globaldevicedata.supervision.logging, c == 0 ? 5 : 12, val);
                    break;
                case 13:
                    BIT.setonebit(ref globaldevicedata.supervision.logging, c == 0 ? 6 : 13, val);
                    break;
                case 14:
                    BIT.setonebit(ref globaldevicedata.supervision.logging, c == 0 ? 7 : 14, val);
                    break;
                case 15:
                    BIT.setonebit(ref globaldevicedata.supervision.logging, c == 0 ? 8 : 15, val);
                    break;
                case 30:
                    BIT.setonebit(ref globaldevicedata.supervision.logging, 17, val);
                    break;

            };
            if (globaldevicedata.hdev != 0)
                fnPtrCommand(globaldevicedata.hdev, CMD.SUPERVISION, 0, 0, ref globaldevicedata.supervision);
        }

        /// <summary>
        /// Tag i maps to bit 31 - i of gposwtch: Tag 0 sets or clears bit 31 and Tag 1 sets or
        /// clears bit 30, the bits SetGPIO reads back. The full supervision structure is sent
        /// afterwards.
        /// </summary>
        private void gpo_Click(object sender, RoutedEventArgs e)
        {
            System.Windows.Controls.Primitives.ToggleButton checkbox = sender as ToggleButton;
            int i = int.Parse(checkbox.Tag.ToString());
            if (checkbox.IsChecked == true)
                globaldevicedata.supervision.gposwtch |= (1 << (31 - i));
            else
                globaldevicedata.supervision.gposwtch &= ~(1 << (31 - i));
            if (globaldevicedata.hdev != 0)
                fnPtrCommand(globaldevicedata.hdev, CMD.SUPERVISION, 0, 0, ref globaldevicedata.supervision);
        }

        /// <summary>
        /// Sends RESET_ONTIME with value 0. The uptime label changes only when a later
        /// SetConfigurationParameter call brings a different uptime.
        /// </summary>
        private void resetuptime_Click(object sender, RoutedEventArgs e)
        {
            fnIntCommand(globaldevicedata.hdev, CMD.RESET_ONTIME, 0, 0, 0);
        }

        /// <summary>
        /// Stores the flag and pushes it to the device section, the external section and all 8
        /// channel sections. Calling with no argument turns advanced mode off.
        /// </summary>
        public void setAdvanced(Boolean value = false)
        {
            this.globaldevicedata.advanced = value;
            this.devicesection.setAdvanced(this.globaldevicedata.advanced);
            this.externalsection.setAdvanced(this.globaldevicedata.advanced);
            for (int i = 0; i < this.channelsection.Length; i++)
                this.channelsection[i].setAdvanced(this.globaldevicedata.advanced); 
        }

        /// <summary>
        /// Toggles from the stored flag, not from the button's IsChecked.
        /// </summary>
        private void advanced_Click(object sender, RoutedEventArgs e)
        {
            this.globaldevicedata.advanced = !this.globaldevicedata.advanced;
            this.setAdvanced(this.globaldevicedata.advanced); 
        }

        /// <summary>
        /// The section's Tag gives the channel, and a Tag that does not parse is ignored. The new
        /// load range from the event args is stored in channel c's setting, and the whole
        /// devicesetting structure is sent with EOLLOADRANGE and the channel index.
        /// </summary>
        private void channelsection_EOLLoadrangeParameter(object sender, RoutedEventArgs e)
        {
            SupervisionChannelSection s = sender as SupervisionChannelSection;
            int c;
            if (int.TryParse(s.Tag.ToString(), out c))
            {
                EOLLoadrangeParameterEventArgs args = e as EOLLoadrangeParameterEventArgs;
                globaldevicedata.devicesetting.oc[c].eolloadrange = args.loadrange;
                if (globaldevicedata.hdev != 0)
                    fnPtrCommand(globaldevicedata.hdev, CMD.EOLLOADRANGE, c, 0, ref globaldevicedata.devicesetting);
            };
        }


        /// <summary>
        /// Only the enable flag is stored in devicesetting. Two commands follow: PILOTTONE_ENABLE
        /// as 1 or 0, then PILOTTONE_LEVEL with the level taken from the event args.
        /// </summary>
        private void channelsection_PilotgeneratorenableParameter(object sender, RoutedEventArgs e)
        {
            SupervisionChannelSection s = sender as SupervisionChannelSection;
            int c;
            if (int.TryParse(s.Tag.ToString(), out c))
            {
                PilotgeneratorenableParameterEventArgs args = e as PilotgeneratorenableParameterEventArgs;
                globaldevicedata.devicesetting.oc[c].pilotgenerator_enable = args.enable;
                if (globaldevicedata.hdev != 0)
                {
                    int enable = args.enable == true ? 1 : 0;
                    fnIntCommand(globaldevicedata.hdev, CMD.PILOTTONE_ENABLE, c, 0, enable);
                    fnFloatCommand(globaldevicedata.hdev, CMD.PILOTTONE_LEVEL, c, 0, args.pilotgenlevel);
                };
            };            
        }

        /// <summary>
        /// Marking the tunnelling preview event handled stops the wheel from scrolling this
        /// ScrollViewer, and elements below it do not receive the wheel either.
        /// </summary>
        private void ScrollViewer_PreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            e.Handled = true;
        }

    }
}
