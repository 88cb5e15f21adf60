/*
 * Displays and edits one amplifier device's configuration in a WPF user control: model, network
 * identity, run time, power-on delay, breaker rating, sample rate, channel names, and the
 * per-channel gain, mode and drive. Values come in through the public Set* methods, which read
 * either a passed MCONFIGURATIONDLGDATA or the shared globaldevicedata and write only the controls
 * whose text differs. User edits go the other way: handlers parse and clamp the text, store the
 * value in globaldevicedata, and send it to the native library when hdev is nonzero.
 * m_events_enabled is cleared while code sets controls itself, so selection handlers do not treat
 * those changes as user edits. setNrOfChannels chooses between a single-gain layout and a
 * per-channel layout based on globaldevicedata.tgx.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Runtime.InteropServices;
using System.Text;
using System.Globalization;

namespace DSPControllerUI
{
    public partial class ConfigurationWindow : UserControl
    {
        /// <summary>
        /// Upper clamp for the power-on delay in the powerdelay handlers. SetSupermeterParameter
        /// also uses it as the current below which mains current gets one decimal place.
        /// </summary>
        private const float m_powerondelay_max = 10.0f;         // seconds
        /// <summary>
        /// Shared device state that this control both reads and writes: configuration,
        /// devicesetting, supermeter readings, channel count, the tgx flag, the owner window and
        /// the native handle hdev. A handle of 0 means no native command is sent.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Gate for the selection and gain handlers. It is false until the control loads, and each
        /// setter clears it while it changes controls so that no device commands or dialogs result.
        /// </summary>
        private bool m_events_enabled;

        /// <summary>
        /// All four fnPtrCommand overloads bind the same native entry point and differ only in how
        /// the last argument is marshalled: a string, a configuration struct, a device-setting
        /// struct, or a float by reference. The float form passes the address of the stored field,
        /// so that field must already hold the value to send.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI", EntryPoint = "fnPtrCommand")]
        private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, string s);
        [DllImport("TGXRemoteAmpsUI", EntryPoint = "fnPtrCommand")]
        private static extern bool fnPtrCommand(long h, CMD cmd, int c, int idx, ref MCONFIGURATIONDLGDATA cfg);
        [DllImport("TGXRemoteAmpsUI", EntryPoint = "fnPtrCommand")]
        private static extern bool fnPtrCommand(long h, CMD cmd, int c, int idx, ref MDEVICESETTING ds);
        [DllImport("TGXRemoteAmpsUI", EntryPoint = "fnPtrCommand")]
        private static extern bool fnPtrCommand(long h, CMD cmd, int c, int idx, ref float p);
        /// <summary>
        /// Sends an integer value for a command. It is used for sample rate, amp mode and amp
        /// drive, with the channel or scope in the third argument.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI", EntryPoint = "fnIntCommand")]
        private static extern bool fnIntCommand(long h, CMD cmd, int c, int idx, int val);
        /// <summary>
        /// Sends a float by value. It is used for the per-channel amplifier gain.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI", EntryPoint = "fnFloatCommand")]
        private static extern bool fnFloatCommand(long h, CMD cmd, int c, int idx, float val);

        private StringBuilder sb = new StringBuilder("");
        private CharBuffer chBuffer = new CharBuffer();
        private ASCIIEncoding enc = new ASCIIEncoding();
        /// <summary>
        /// These five arrays hold one entry per channel, index 0 to 7, and the constructor fills
        /// them. Loops and the Tag-driven handlers can then reach a channel's controls by number.
        /// </summary>
        private TextBox[] channelname = new TextBox[8] { null, null, null, null, null, null, null, null };
        private Label[] channelnamelabel = new Label[8] { null, null, null, null, null, null, null, null };
        private ComboBox[] modectrls = new ComboBox[8] { null, null, null, null, null, null, null, null };
        private ComboBox[] drivectrls = new ComboBox[8] { null, null, null, null, null, null, null, null };
        private QuasaRel.UpDownControl[] ampgainctrls = new QuasaRel.UpDownControl[8] { null, null, null, null, null, null, null, null };
        /// <summary>
        /// The gain clamp range is a field rather than a constant because setNrOfChannels narrows
        /// it to 24 to 40 dB for tgx devices.
        /// </summary>
        private float AMPGAIN_MIN = 20.0f;      // 20 dB
        private float AMPGAIN_MAX = 44.0f;      // 44 dB
        /// <summary>
        /// The numeric values match the bytes stored in configuration.ampmode and ampdrive. They
        /// are cast to int when sent to the device.
        /// </summary>
        private enum AMPMODE { NORMAL = 0, BRIDGED = 1, PARALLEL = 2, PAR_BRIDGE = 3 };
        private enum AMPDRIVE { LO_Z = 0, _70V = 1, _100V = 2, _140V = 3, _200V = 4 };

        /// <summary>
        /// Builds the per-channel lookup arrays from the named XAML controls. It also gives the
        /// sample-rate box two items, and their indexes 0 and 1 are what
        /// sampleratectrl_SelectionChanged sends.
        /// </summary>
        public ConfigurationWindow()
        {
            InitializeComponent();

            // populate arrays to speed up code later on

            ampgainctrls[0] = ampgain1ctrl; ampgainctrls[1] = ampgain2ctrl; ampgainctrls[2] = ampgain3ctrl; ampgainctrls[3] = ampgain4ctrl;
            ampgainctrls[4] = ampgain5ctrl; ampgainctrls[5] = ampgain6ctrl; ampgainctrls[6] = ampgain7ctrl; ampgainctrls[7] = ampgain8ctrl;

            modectrls[0] = mode1ctrl; modectrls[1] = mode2ctrl; modectrls[2] = mode3ctrl; modectrls[3] = mode4ctrl;
            modectrls[4] = mode5ctrl; modectrls[5] = mode6ctrl; modectrls[6] = mode7ctrl; modectrls[7] = mode8ctrl;

            drivectrls[0] = drive1ctrl; drivectrls[1] = drive2ctrl; drivectrls[2] = drive3ctrl; drivectrls[3] = drive4ctrl;
            drivectrls[4] = drive5ctrl; drivectrls[5] = drive6ctrl; drivectrls[6] = drive7ctrl; drivectrls[7] = drive8ctrl; 

            channelname[0] = channelname1; channelname[1] = channelname2; channelname[2] = channelname3; channelname[3] = channelname4;
            channelname[4] = channelname5; channelname[5] = channelname6; channelname[6] = channelname7; channelname[7] = channelname8;

            channelnamelabel[0] = channelname1label; channelnamelabel[1] = channelname2label; channelnamelabel[2] = channelname3label; channelnamelabel[3] = channelname4label;
            channelnamelabel[4] = channelname5label; channelnamelabel[5] = channelname6label; channelnamelabel[6] = channelname7label; channelnamelabel[7] = channelname8label;

            sampleratectrl.Items.Add("48 kHz");
            sampleratectrl.Items.Add("96 kHz");

            // No item equals the empty string, so the sample-rate box starts with nothing selected
            // until SetSamplerate runs.
            sampleratectrl.SelectedValue = "";
        }

        /// <summary>
        /// Lays out the controls for the device kind. A tgx device shows one shared gain control
        /// and its own channel labels, and narrows the gain range. Otherwise the gain label and all
        /// eight name boxes move into ampgaingridctrl, and each active channel gets its gain, mode
        /// and drive controls filled in from the stored configuration.
        /// </summary>
        public void setNrOfChannels()
        {
            // CheckAmpDriveControls sets SelectedValue on the drive boxes, which would otherwise
            // fire drivectrl_SelectionChanged and send drive commands.
            m_events_enabled = false;
            if (globaldevicedata.tgx)
            {
                for (int c = 0; c < globaldevicedata.nrofchannels; ++c)
                {
                    channelnamelabel[c].Content = globaldevicedata.tgxchannellabel[c];
                }
                ampgainctrl.Visibility = Visibility.Visible;
                for (int c = 0; c < globaldevicedata.nrofchannels; ++c)
                {
                    Label l = channelnamelabel[c];
                    TextBox t = channelname[c];
                    l.Visibility = t.Visibility = Visibility.Visible;
                }
                AMPGAIN_MIN = 24.0f;
                AMPGAIN_MAX = 40.0f;
            }
            else
            {
                // replanting the ampgain related controls into another Grid to 
                // fit the additional four IPX channels into the left panel
                miscgridctrl.Children.Remove(ampgainlabelctrl);
                // The eight name rows are placed at grid rows 2 to 9, with the label in column 0
                // and the text box in column 1, under the gain label in row 1.
                ampgaingridctrl.Children.Add(ampgainlabelctrl);
                Grid.SetRow(ampgainlabelctrl, 1);
                Grid.SetColumn(ampgainlabelctrl, 4);
                for (int i = 0; i < 8; ++i)
                {
                    labelgridctrl.Children.Remove(channelname[i]);
                    labelgridctrl.Children.Remove(channelnamelabel[i]);
                    ampgaingridctrl.Children.Add(channelname[i]);
                    ampgaingridctrl.Children.Add(channelnamelabel[i]);
                    Grid.SetRow(channelnamelabel[i], i + 2);
                    Grid.SetColumn(channelnamelabel[i], 0);
                    Grid.SetRow(channelname[i], i + 2);
                    Grid.SetColumn(channelname[i], 1);
                }
                for (int c = 0; c < globaldevicedata.nrofchannels; ++c)
                {
                    QuasaRel.UpDownControl up = ampgainctrls[c];
                    ComboBox mode = modectrls[c];
                    ComboBox drive = drivectrls[c];
                    TextBox t = channelname[c];
                    Label l = channelnamelabel[c];
                    l.Visibility = up.Visibility = mode.Visibility = drive.Visibility = t.Visibility = Visibility.Visible;
                    // One mode byte serves each channel pair, so the index is c / 2. For example,
                    // channels 4 and 5 both read ampmode[2].
                    CheckAmpDriveControls(ref globaldevicedata.configuration, c, globaldevicedata.configuration.ampmode[c / 2], globaldevicedata.configuration.ampdrive[c]);
                    CheckAmpGainControls(ref globaldevicedata.configuration, c, globaldevicedata.configuration.ampdrive[c]);
                }
                ampgaingridctrl.Visibility = Visibility.Visible;
            }
            ampgainlabelctrl.Visibility = Visibility.Visible;
            m_events_enabled = true;
        }

        /// <summary>
        /// Events are enabled only after the control loads, so selection changes made during
        /// construction or XAML setup send nothing.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            sb.Capacity = 128;
            m_events_enabled = true;
        }

        /// <summary>
        /// Rebuilds channel c's mode and drive lists in place so they offer only valid choices,
        /// then selects the current drive and sets the channel visibility that the pair's mode
        /// implies. Every add and remove is guarded by Contains, so repeated calls leave each entry
        /// in the list at most once. Both callers clear m_events_enabled first, because the
        /// SelectedValue changes here would otherwise send commands.
        /// </summary>
        private void CheckAmpDriveControls(ref MCONFIGURATIONDLGDATA configuration, int c, int mode, int drive)
        {
            if (!modectrls[c].Items.Contains("NORMAL")) modectrls[c].Items.Add("NORMAL");
            if (!modectrls[c].Items.Contains("PARALLEL")) modectrls[c].Items.Add("PARALLEL");

            // Only the IPX20:4 device type loses the two bridge modes; every other device type
            // gets them.
            if (configuration.devicetype != "IPX20:4")
            {
                // bridge only supported by VLD amp devices
                if (!modectrls[c].Items.Contains("BRIDGE")) modectrls[c].Items.Add("BRIDGE");
                if (!modectrls[c].Items.Contains("PAR-BRIDGE")) modectrls[c].Items.Add("PAR-BRIDGE");
            }
            else
            {
                // IPX channels do not support bridge mode
                if (modectrls[c].Items.Contains("BRIDGE")) modectrls[c].Items.Remove("BRIDGE");
                if (modectrls[c].Items.Contains("PAR-BRIDGE")) modectrls[c].Items.Remove("PAR-BRIDGE");
            }

            // Low-Z, 70V and 100V are always offered. The extra steps depend on device type and,
            // for other devices, on the pair's mode.
            if (!drivectrls[c].Items.Contains("Low-Z")) drivectrls[c].Items.Add("Low-Z");
            if (!drivectrls[c].Items.Contains("70V")) drivectrls[c].Items.Add("70V");
            if (!drivectrls[c].Items.Contains("100V")) drivectrls[c].Items.Add("100V");

            if (configuration.devicetype == "IPX20:4")
            {
                // IPX devices have 140V but never 200V in the drive range list
                if (!drivectrls[c].Items.Contains("140V")) drivectrls[c].Items.Add("140V");
                if (drivectrls[c].Items.Contains("200V")) drivectrls[c].Items.Remove("200V");
            }
            else
            {
                // VLDX devices must have BOTH 140V and 200V added to the drive range list in these mode
                if ((mode == (int)AMPMODE.BRIDGED) || (mode == (int)AMPMODE.PAR_BRIDGE))
                {
                    if (!drivectrls[c].Items.Contains("140V")) this.drivectrls[c].Items.Add("140V");
                    if (!drivectrls[c].Items.Contains("200V")) this.drivectrls[c].Items.Add("200V");
                }
                else
                {
                    // VLD or VLDX devices must NEVER have 140V or 200V added to the drive range list in either other mode
                    if (drivectrls[c].Items.Contains("140V")) this.drivectrls[c].Items.Remove("140V");
                    if (drivectrls[c].Items.Contains("200V")) this.drivectrls[c].Items.Remove("200V");
                }
            }

            // If the stored drive is not in the rebuilt list, the last item is shown instead. For
            // example, a stored 200V after the pair returns to NORMAL shows 100V. Only the display
            // changes; configuration.ampdrive keeps its value.
            string str = convertAmpdriveEnumToAmpdriveString((AMPDRIVE)drive);
            if (drivectrls[c].Items.Contains(str))
            {
                if ((drivectrls[c].SelectedValue == null) || (drivectrls[c].SelectedValue.ToString() != str))
                    drivectrls[c].SelectedValue = str;
            }
            else
            {
                if (!drivectrls[c].Items.Contains(str))
                    drivectrls[c].SelectedValue = drivectrls[c].Items[drivectrls[c].Items.Count - 1];
            }

            // show input VLD if required
            switch ((AMPMODE)mode)
            {
                case AMPMODE.NORMAL:
                    // c / 4 * 2 is the mode index of the first pair in the channel's group of
                    // four. For c = 5 it is ampmode[2]. When that pair is PAR_BRIDGE (value 3),
                    // the whole group is handled by the PAR_BRIDGE case, and skipping here stops a
                    // later channel in the loop from showing controls that case hid.
                    int VLD1MODE = c / 4 * 2;
                    if (configuration.ampmode[VLD1MODE] != 0x03)
                    {
                        // Pair base: for c = 5 this is 4. In NORMAL both channels of the pair are
                        // shown.
                        int VLD2MODE = c / 2 * 2;
                        ShowChannelVLDData(VLD2MODE, true);
                        ShowChannelVLDData(VLD2MODE + 1, true);
                    }
                    break;

                case AMPMODE.BRIDGED:
                    VLD1MODE = c / 4 * 2;
                    if (configuration.ampmode[VLD1MODE] != 0x03)
                    {
                        int VLD2MODE = c / 2 * 2;
                        ShowChannelVLDData(VLD2MODE, true);
                        // A bridged pair is controlled from its first channel, so the second
                        // channel's controls are collapsed. For c = 5 this shows 4 and hides 5.
                        ShowChannelVLDData(VLD2MODE + 1, false);
                    }
                    break;

                case AMPMODE.PARALLEL:
                    VLD1MODE = c / 4 * 2;
                    if (configuration.ampmode[VLD1MODE] != 0x03)
                    {
                        int VLD2MODE = c / 2 * 2;
                        ShowChannelVLDData(VLD2MODE, true);
                        ShowChannelVLDData(VLD2MODE + 1, false);
                    }
                    break;

                case AMPMODE.PAR_BRIDGE:
                    // The group of four is controlled from its first channel. For c = 6 the base
                    // is 4, so 4 is shown and 5, 6 and 7 are hidden.
                    int VLDMODE = (c / 4) * 4;
                    ShowChannelVLDData(VLDMODE, true);
                    ShowChannelVLDData(VLDMODE + 1, false);
                    ShowChannelVLDData(VLDMODE + 2, false);
                    ShowChannelVLDData(VLDMODE + 3, false);
                    break;
            }
        }
        /// <summary>
        /// Only drive 0 (Low-Z) allows a gain setting. It shows the stored gain as a whole number,
        /// so 32.0 becomes "32 dB". Any other drive disables the control and shows the fixed text
        /// "+6dBu". The text is not written while the control has focus, so a value the user is
        /// typing is not overwritten. Writing only when the text differs avoids needless change
        /// events.
        /// </summary>
        private void CheckAmpGainControls(ref MCONFIGURATIONDLGDATA configuration, int c, byte drive)
        {
            if (drive == 0)
            {
                ampgainctrls[c].IsEnabled = true;
                if (!ampgainctrls[c].IsFocused)
                {
                    string str = globaldevicedata.devicesetting.amp_gain[c].ToString("F0", CultureInfo.InvariantCulture) + " dB";
                    if (ampgainctrls[c].Text != str) ampgainctrls[c].Text = str;
                }
            }
            else
            {
                ampgainctrls[c].IsEnabled = false;
                if (ampgainctrls[c].Text != "+6dBu")
                    ampgainctrls[c].Text = "+6dBu";
            }
        }

        /// <summary>
        /// Collapsed removes the controls from layout rather than just hiding them. The channel's
        /// name label is not changed here.
        /// </summary>
        private void ShowChannelVLDData(int channel, bool show)
        {
            Visibility vis = show ? Visibility.Visible : Visibility.Collapsed;
            this.channelname[channel].Visibility = modectrls[channel].Visibility = ampgainctrls[channel].Visibility = drivectrls[channel].Visibility = vis;
        }
        
        /// <summary>
        /// Updates each display field only where the incoming configuration differs from
        /// globaldevicedata.configuration as it stands. This method does not copy the incoming
        /// values there. For non-tgx devices it also rebuilds and reselects every active channel's
        /// mode and drive lists with events disabled.
        /// </summary>
        public void SetParameter(ref MCONFIGURATIONDLGDATA configuration)
        {
            m_events_enabled = false;

            if (globaldevicedata.configuration.devicetype != configuration.devicetype)
                modellabel.Content = configuration.devicetype;
            if (!globaldevicedata.configuration.ip.SequenceEqual<byte>(configuration.ip))
                ipaddresslabel.Content = configuration.ip[0] + "." + configuration.ip[1] + "." + configuration.ip[2] + "." + configuration.ip[3];
            if (!globaldevicedata.configuration.mac.SequenceEqual<byte>(configuration.mac))
                maclabel.Content = configuration.mac[0].ToString("X02") + "-"
                                 + configuration.mac[1].ToString("X02") + "-"
                                 + configuration.mac[2].ToString("X02") + "-"
                                 + configuration.mac[3].ToString("X02") + "-"
                                 + configuration.mac[4].ToString("X02") + "-"
                                 + configuration.mac[5].ToString("X02");

            if (globaldevicedata.configuration.revision != configuration.revision)
                revisionlabel.Content = configuration.revision;
            if (globaldevicedata.configuration.ontime != configuration.ontime)
            {
                // Splits the on-time seconds into days, hours, minutes and seconds by repeated
                // modulo and division. For example, 93784 gives 4 s, then 1563 min; 3 min, then 26
                // h; 2 h, then 1 day, so the label reads "1d 02h 03m 04s".
                long n = configuration.ontime;
                long seconds = n % 60; n = (n - seconds) / 60;
                long minutes = n % 60; n = (n - minutes) / 60;
                long hours = n % 24; n = (n - hours) / 24;
                long days = n;
                
                ontimelabel.Content = days.ToString() + "d " + hours.ToString("D02") + "h " + minutes.ToString("D02") + "m " + seconds.ToString("D02") + "s";
            }

            if (globaldevicedata.configuration.powerdelay != configuration.powerdelay)
                this.powerdelay.Text = configuration.powerdelay.ToString("F01", CultureInfo.InvariantCulture) + " s";

            if (!globaldevicedata.tgx)
            {
                for (int c = 0; c < globaldevicedata.nrofchannels; ++c)
                {
                    // The lists are rebuilt before the mode and drive strings are selected, so the
                    // items being selected already exist in the boxes.
                    CheckAmpDriveControls(ref configuration, c, configuration.ampmode[c / 2], configuration.ampdrive[c]);
                    CheckAmpGainControls(ref configuration, c, configuration.ampdrive[c]);

                    string str = convertAmpmodeEnumToAmpmodeString((AMPMODE)configuration.ampmode[c / 2]);
                    string curstr = (modectrls[c].SelectedValue == null) ? "" : modectrls[c].SelectedValue.ToString();
                    if (curstr != str) modectrls[c].SelectedValue = str;
                    
                    str = convertAmpdriveEnumToAmpdriveString((AMPDRIVE)configuration.ampdrive[c]);
                    curstr = (this.drivectrls[c].SelectedValue == null) ? "" : drivectrls[c].SelectedValue.ToString();
                    // This uses the same fallback to the last drive item as CheckAmpDriveControls
                    // when the stored drive is no longer offered.
                    if (curstr != str)
                    {
                        if (drivectrls[c].Items.Contains(str))
                            drivectrls[c].SelectedValue = str;
                        else
                            drivectrls[c].SelectedValue = drivectrls[c].Items[drivectrls[c].Items.Count - 1];
                    }
                }
            }
            m_events_enabled = true;
        }
        /// <summary>
        /// Turns the stored rate in Hz into the item text used in the constructor. For example,
        /// 48000 becomes "48 kHz". Events are off during selection, so
        /// sampleratectrl_SelectionChanged skips its dialog and only resyncs.
        /// </summary>
        public void SetSamplerate()
        {
            string str = (globaldevicedata.devicesetting.samplerate / 1000.0f).ToString("F00", CultureInfo.InvariantCulture) + " kHz";
            m_events_enabled = false;
            this.sampleratectrl.SelectedValue = str;
            m_events_enabled = true;
        }
        /// <summary>
        /// Refreshes the controls that come from devicesetting: the device name, the sample rate,
        /// the breaker text, and either the shared tgx gain or each channel's gain control.
        /// breakervalue_ValueCancelled ignores its arguments, so calling it with nulls simply
        /// reformats the breaker text.
        /// </summary>
        public void SetDeviceSettingsParameter()
        {
            m_events_enabled = false;
            devicename.Text = globaldevicedata.devicesetting.name;
            SetSamplerate();
            breakervalue_ValueCancelled(null, null);
            if (globaldevicedata.tgx)
                ampgainctrl.Text = globaldevicedata.devicesetting.amp_gain[0].ToString("F0", CultureInfo.InvariantCulture) + " dB";
            else
            {
                for (int c = 0; c < globaldevicedata.nrofchannels; ++c)
                    CheckAmpGainControls(ref globaldevicedata.configuration, c, globaldevicedata.configuration.ampdrive[c]);
            }
            m_events_enabled = true;
        }
        public void SetSupermeterParameter()
        {
            m_events_enabled = false;
            // Bits 9, 10 and 11 of the device state flag drive three labels. Each XOR is true only
            // when the bit and the displayed text disagree, so a label is rewritten only when its
            // state changes.
            if (BIT.getonebit(ref globaldevicedata.supermeter_reading.device.stateflag, 9) ^ (operatingmodelabel.Content == "BRIDGED"))
                operatingmodelabel.Content = (BIT.getonebit(ref globaldevicedata.supermeter_reading.device.stateflag, 9)) ? "BRIDGED" : "NORMAL";
            if (BIT.getonebit(ref globaldevicedata.supermeter_reading.device.stateflag, 10) ^ (amproutinglabel.Content == "PARALLEL"))
                amproutinglabel.Content = (BIT.getonebit(ref globaldevicedata.supermeter_reading.device.stateflag, 10)) ? "PARALLEL" : "DUAL";
            if (BIT.getonebit(ref globaldevicedata.supermeter_reading.device.stateflag, 11) ^ (groundliftlabel.Content == "UNGROUNDED"))
                groundliftlabel.Content = (BIT.getonebit(ref globaldevicedata.supermeter_reading.device.stateflag, 11)) ? "UNGROUNDED" : "GROUNDED";

            // Mains readings are shown only if bit 2 or bit 3 of configuration.ds is set, which is
            // mask 0x0C. For example, ds = 4 shows readings, while ds = 1 shows "- V, - A".
            bool d_ct = 0 != (globaldevicedata.configuration.ds & (1 << 3 | 1 << 2));
            if (d_ct)
            {
                // Voltage is shown as a whole number. Current keeps one decimal place below 10 A
                // and none above, so 3.4 shows as "3.4 A" and 12.6 as "13 A".
                string str = globaldevicedata.supermeter_reading.device.mains_u.ToString("F00", CultureInfo.InvariantCulture) + " V, "
                       + globaldevicedata.supermeter_reading.device.main_i.ToString((globaldevicedata.supermeter_reading.device.main_i < m_powerondelay_max) ? "F01" : "F00", CultureInfo.InvariantCulture) + " A";
                if (mainsvoltagelabel.Content.ToString() != str)
                    mainsvoltagelabel.Content = str;
            }
            else mainsvoltagelabel.Content = "- V, - A";
            m_events_enabled = true;
        }
        /// <summary>
        /// Sets the name box directly, with no check for focus, unlike SetChannellabel.
        /// </summary>
        public void SetDevicename(string s)
        {
            this.devicename.Text = s;
        }
        public void SetChannelname(int c, string s)
        {
        }
        /// <summary>
        /// Does nothing while the user is editing that channel's name box. Otherwise it writes the
        /// name both to the box and to devicesetting.oc[c].name.
        /// </summary>
        public void SetChannellabel(int c, string s)
        {
            if (!this.channelname[c].IsFocused)
            {
                channelname[c].Text = globaldevicedata.devicesetting.oc[c].name = s;
            }
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            
        }

        /// <summary>
        /// Return or Tab commits the name to devicesetting and sends it as a string command.
        /// Marking Tab as handled keeps focus in the box. Escape restores the stored name.
        /// </summary>
        private void devicename_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if ((e.Key == Key.Return) || (e.Key == Key.Tab))
            {
                e.Handled = true;
                globaldevicedata.devicesetting.name = devicename.Text;
                if (globaldevicedata.hdev != 0)
                    fnPtrCommand(globaldevicedata.hdev, CMD.DEVICENAME, 0, 0, globaldevicedata.devicesetting.name);
            }
            else if (e.Key == Key.Escape)
            {
                e.Handled = true;
                devicename.Text = globaldevicedata.devicesetting.name;
            }
        }

        /// <summary>
        /// Leaving the box always shows the stored name. An edit not committed with Return or Tab
        /// is therefore discarded, while a committed one is already stored and stays.
        /// </summary>
        private void devicename_LostFocus(object sender, RoutedEventArgs e)
        {
            TextBox textbox = (sender as TextBox);
            textbox.Text = globaldevicedata.devicesetting.name;
        }

        /// <summary>
        /// The text box's Tag holds its channel index as text, so int.Parse throws if a Tag is not
        /// a number. When oc is null the method returns before looking at the key, so the key is
        /// left unhandled.
        /// </summary>
        private void output_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            int idx = int.Parse((sender as TextBox).Tag.ToString());
            if (this.globaldevicedata.devicesetting.oc == null) return;

            if ((e.Key == Key.Return) || (e.Key == Key.Tab))
            {
                e.Handled = true;
                this.globaldevicedata.devicesetting.oc[idx].name = (sender as TextBox).Text;
                if (globaldevicedata.hdev != 0)
                    fnPtrCommand(globaldevicedata.hdev, CMD.CHANNELLABEL, idx, 0, this.globaldevicedata.devicesetting.oc[idx].name);
            }
            else if (e.Key == Key.Escape)
            {
                e.Handled = true;
                this.channelname[idx].Text = this.globaldevicedata.devicesetting.oc[idx].name;
            }
        }

        /// <summary>
        /// Restores the stored channel name when focus leaves, discarding any text not committed
        /// with Return or Tab.
        /// </summary>
        private void outputname_LostFocus(object sender, RoutedEventArgs e)
        {
            if (this.globaldevicedata.devicesetting.oc != null)
            {
                TextBox tb = sender as TextBox;
                int idx = int.Parse((sender as TextBox).Tag.ToString());
                tb.Text = this.globaldevicedata.devicesetting.oc[idx].name;
            }
        }

        /// <summary>
        /// Turns a preset number into display text. 1 to 20 become U01 to U20, above 20 the
        /// numbering restarts with F, so 23 becomes "F03", and 0 or below becomes "-".
        /// </summary>
        private string GetPresetFromIndex(int idx)
        {
            if (idx > 20)
                return "F" + (idx - 20).ToString("D02");
            else if (idx > 0)
                return "U" + (idx).ToString("D02");
            else
                return "-";
        }
        /// <summary>
        /// Collects the leading numeric part of a display string. Digits, '.' and '-' are kept, ','
        /// becomes '.', spaces are skipped, and the first other character ends the scan. So "32 dB"
        /// gives "32" and "2,5 s" gives "2.5". "+6dBu" stops at '+', leaving an empty string, so
        /// the parse fails. The ref string is read but never changed.
        /// </summary>
        private bool GetFloatFromString(ref string s, out float fval)
        {
            fval = 0f;
            string tempstr = "";
            foreach (char ch in s)
            {
                if (((ch >= '0') && (ch <= '9')) || (ch == '.') || (ch == ',') || (ch == '-'))
                    if (ch == ',') tempstr += '.'; else tempstr += ch;
                else if (ch == ' ')
                    continue;
                else break;
            }
            // Invariant culture makes '.' the decimal separator whatever the locale. Commas have
            // already been turned into points.
            return float.TryParse(tempstr, NumberStyles.Float | NumberStyles.AllowThousands | NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite, CultureInfo.InvariantCulture, out fval);
        }
        private void set_Click(object sender, RoutedEventArgs e)
        {
            
        }

        /// <summary>
        /// Rounds to tenths, rewrites the box and stores the value in configuration.powerdelay. The
        /// handlers then send that stored field by reference.
        /// </summary>
        private void powerdelay1(float fval)
        {
            fval = (float)Math.Round(fval, 1);
            this.powerdelay.Text = fval.ToString("F01", CultureInfo.InvariantCulture) + " s";
            globaldevicedata.configuration.powerdelay = fval;
        }
        /// <summary>
        /// Steps the delay down by 0.1 s from the displayed value and clamps it to 0 to 10 s. For
        /// example, "2.5 s" becomes 2.4 and then "2.4 s". The value is stored even while events are
        /// disabled, but it is sent only when events are enabled. Text that will not parse restores
        /// the stored delay.
        /// </summary>
        private void powerdelay_ValueDown(object sender, RoutedEventArgs e)
        {
            float fval = 0f;
            string str = this.powerdelay.Text;
            if (GetFloatFromString(ref str, out fval))
            {
                fval -= 0.1f;
                if (fval < 0f) fval = 0f;
                else if (fval > m_powerondelay_max) fval = m_powerondelay_max;
                powerdelay1(fval);
                if (m_events_enabled && (globaldevicedata.hdev != 0))
                    fnPtrCommand(globaldevicedata.hdev, CMD.POWERDELAY, 0, 0, ref globaldevicedata.configuration.powerdelay);
            }
            else
            {
                powerdelay1(globaldevicedata.configuration.powerdelay);
            }
        }
        /// <summary>
        /// Steps the delay up by 0.1 s, capped at m_powerondelay_max, so "10.0 s" stays at 10.0.
        /// </summary>
        private void powerdelay_ValueUp(object sender, RoutedEventArgs e)
        {
            float fval = 0f;
            string str = this.powerdelay.Text;
            if (GetFloatFromString(ref str, out fval))
            {
                fval += 0.1f;
                // limits are checked for inside
                if (fval < 0f) fval = 0f;
                else if (fval > m_powerondelay_max) fval = m_powerondelay_max;
                powerdelay1(fval);
                if (m_events_enabled && (globaldevicedata.hdev != 0))
                    fnPtrCommand(globaldevicedata.hdev, CMD.POWERDELAY, 0, 0, ref globaldevicedata.configuration.powerdelay);
            }
            else
            {
                powerdelay1(globaldevicedata.configuration.powerdelay);
            }
        }
        /// <summary>
        /// Takes a typed delay as it is, clamped to 0 to 10 s and rounded to tenths by powerdelay1.
        /// For example, "12" becomes "10.0 s".
        /// </summary>
        private void powerdelay_ValueChanged(object sender, RoutedEventArgs e)
        {
            float fval = 0f;
            string str = this.powerdelay.Text;
            if (GetFloatFromString(ref str, out fval))
            {
                if (fval < 0f) fval = 0f;
                else if (fval > m_powerondelay_max) fval = m_powerondelay_max;
                powerdelay1(fval);
                if (m_events_enabled && (globaldevicedata.hdev != 0))
                    fnPtrCommand(globaldevicedata.hdev, CMD.POWERDELAY, 0, 0, ref globaldevicedata.configuration.powerdelay);
            }
            else
            {
                powerdelay1(globaldevicedata.configuration.powerdelay);
            }
        }
        /// <summary>
        /// Discards the displayed text and shows the stored delay again.
        /// </summary>
        private void powerdelay_ValueCancelled(object sender, RoutedEventArgs e)
        {
            powerdelay1(globaldevicedata.configuration.powerdelay);
        }
        
        /// <summary>
        /// Steps the breaker rating down by 1 A and clamps it to 6 to 32 A, so "6 A" stays at 6.
        /// The final call always reformats the text from the stored rating, so text that will not
        /// parse simply reverts.
        /// </summary>
        private void breakervalue_ValueDown(object sender, RoutedEventArgs e)
        {
            float fval = 0.0f;
            string str = this.breakervalue.Text;
            if (GetFloatFromString(ref str, out fval))
            {
                fval--;
                if (fval < 6f) fval = 6f;
                else if (fval > 32f) fval = 32f;
                globaldevicedata.devicesetting.breaker_rating = fval;
                if (m_events_enabled && (globaldevicedata.hdev != 0))
                    fnPtrCommand(globaldevicedata.hdev, CMD.BREAKERVALUE, 0, 0, ref globaldevicedata.devicesetting.breaker_rating);
            }
            breakervalue_ValueCancelled(sender, e);
        }
        /// <summary>
        /// Steps the breaker rating up by 1 A, capped at 32 A.
        /// </summary>
        private void breakervalue_ValueUp(object sender, RoutedEventArgs e)
        {
            float fval = 0.0f;
            string str = this.breakervalue.Text;
            if (GetFloatFromString(ref str, out fval))
            {
                fval++;
                // limits are checked for inside
                if (fval < 6f) fval = 6f;
                else if (fval > 32f) fval = 32f;
                globaldevicedata.devicesetting.breaker_rating = fval;
                if (m_events_enabled && (globaldevicedata.hdev != 0))
                    fnPtrCommand(globaldevicedata.hdev, CMD.BREAKERVALUE, 0, 0, ref globaldevicedata.devicesetting.breaker_rating);
            }
            breakervalue_ValueCancelled(sender, e);
        }
        /// <summary>
        /// A typed rating is stored without rounding, so "10.4" is stored as 10.4 but shown as "10
        /// A".
        /// </summary>
        private void breakervalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            float fval = 0.0f;
            string str = this.breakervalue.Text;
            if (GetFloatFromString(ref str, out fval))
            {
                if (fval < 6f) fval = 6f;
                else if (fval > 32f) fval = 32f;
                globaldevicedata.devicesetting.breaker_rating = fval;
                if (m_events_enabled && (globaldevicedata.hdev != 0))
                    fnPtrCommand(globaldevicedata.hdev, CMD.BREAKERVALUE, 0, 0, ref globaldevicedata.devicesetting.breaker_rating);
            }
            breakervalue_ValueCancelled(sender, e);
        }
        private void breakervalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            this.breakervalue.Text = globaldevicedata.devicesetting.breaker_rating.ToString("F0", CultureInfo.InvariantCulture) + " A";
        }
       
        /// <summary>
        /// Unlike the power-delay handlers, the whole method, including the final reformat, is
        /// skipped while events are disabled. The channel comes from the control's Tag. One step of
        /// 1 dB is clamped to the current gain range, so 20 dB goes down to 20 and stays there, and
        /// the gain is sent by value.
        /// </summary>
        private void ampgain_ValueDown(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl upctrl = sender as QuasaRel.UpDownControl;
            if (m_events_enabled)
            {
                float fval = 0.0f;
                string str = upctrl.Text;
                if (GetFloatFromString(ref str, out fval))
                {
                    fval -= 1.0f;
                    if (fval < AMPGAIN_MIN) fval = AMPGAIN_MIN;
                    else if (fval > AMPGAIN_MAX) fval = AMPGAIN_MAX;
                    int channel = int.Parse(upctrl.Tag.ToString());
                    globaldevicedata.devicesetting.amp_gain[channel] = fval;
                    if (globaldevicedata.hdev != 0)
                        fnFloatCommand(globaldevicedata.hdev, CMD.AMPGAIN, channel, 0, globaldevicedata.devicesetting.amp_gain[channel]);
                }
                ampgain_ValueCancelled(sender, e);
            }
        }
        /// <summary>
        /// Steps the gain up by 1 dB. At the top of the range, for example "44 dB" on a non-tgx
        /// device, it stays at 44.
        /// </summary>
        private void ampgain_ValueUp(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl upctrl = sender as QuasaRel.UpDownControl;
            if (m_events_enabled)
            {
                float fval = 0.0f;
                string str = upctrl.Text;
                if (GetFloatFromString(ref str, out fval))
                {
                    fval += 1.0f;
                    // limits are checked for inside
                    if (fval < AMPGAIN_MIN) fval = AMPGAIN_MIN;
                    else if (fval > AMPGAIN_MAX) fval = AMPGAIN_MAX;
                    int channel = int.Parse(upctrl.Tag.ToString());
                    globaldevicedata.devicesetting.amp_gain[channel] = fval;
                    if (globaldevicedata.hdev != 0)
                        fnFloatCommand(globaldevicedata.hdev, CMD.AMPGAIN, channel, 0, globaldevicedata.devicesetting.amp_gain[channel]);
                }
                ampgain_ValueCancelled(sender, e);
            }
        }
        /// <summary>
        /// Applies a typed gain clamped to the range. A disabled channel showing "+6dBu" fails to
        /// parse, so nothing is stored and the text is reformatted from the stored gain.
        /// </summary>
        private void ampgain_ValueChanged(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl upctrl = sender as QuasaRel.UpDownControl;
            if (m_events_enabled)
            {
                float fval = 0.0f;
                string str = upctrl.Text;
                if (GetFloatFromString(ref str, out fval))
                {
                    if (fval < AMPGAIN_MIN) fval = AMPGAIN_MIN;
                    else if (fval > AMPGAIN_MAX) fval = AMPGAIN_MAX;
                    int channel = int.Parse(upctrl.Tag.ToString());
                    globaldevicedata.devicesetting.amp_gain[channel] = fval;
                    if (globaldevicedata.hdev != 0)
                        fnFloatCommand(globaldevicedata.hdev, CMD.AMPGAIN, channel, 0, globaldevicedata.devicesetting.amp_gain[channel]);
                }
                ampgain_ValueCancelled(sender, e);
            }
        }
        /// <summary>
        /// Runs at the end of each gain handler and when focus leaves, so whatever the user typed
        /// is replaced by the stored, clamped value.
        /// </summary>
        private void ampgain_ValueCancelled(object sender, RoutedEventArgs e)
        {
            QuasaRel.UpDownControl upctrl = sender as QuasaRel.UpDownControl;
            int channel = int.Parse(upctrl.Tag.ToString());
            // Reformats the sending control from the gain stored for its Tag channel.
            upctrl.Text = globaldevicedata.devicesetting.amp_gain[channel].ToString("F0", CultureInfo.InvariantCulture) + " dB";
        }

        /// <summary>
        /// Moves a window up by however far it extends past the bottom of the primary screen. For
        /// example, Top 900 and Height 300 on a 1080-high screen give an overhang of 120, so Top
        /// becomes 780.
        /// </summary>
        private void CheckWindowPosition(Window w)
        {
            double ydrag = w.Top + w.Height - SystemParameters.PrimaryScreenHeight;
            if (ydrag > 0)
                w.Top -= ydrag;
        }

        /// <summary>
        /// When events are enabled, a confirmation dialog opens near the mouse pointer. If the user
        /// confirms, the selected index (0 for 48 kHz, 1 for 96 kHz) is sent, with the third
        /// argument set to 1 when the dialog's allamplifiers option is set. SetSamplerate then
        /// always reselects the stored rate. The box therefore keeps showing the old rate until
        /// globaldevicedata.devicesetting.samplerate changes and SetSamplerate or
        /// SetDeviceSettingsParameter runs again.
        /// </summary>
        private void sampleratectrl_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (m_events_enabled)
            {
                SolreNor.SamplerateDialog sr = new SolreNor.SamplerateDialog();
                sr.Owner = (Window)globaldevicedata.mainwindow;
                // The mouse position is relative to the owner window. Adding the owner's Left and
                // Top, plus 50, places the dialog just below and to the right of the pointer on
                // screen.
                Point pt = Mouse.GetPosition(sr.Owner as IInputElement);
                sr.Left = pt.X + sr.Owner.Left + 50.0;
                sr.Top = pt.Y + sr.Owner.Top + 50.0;
                sr.Resources = sr.Owner.Resources;
                sr.ShowDialog();  // can be true or false
                if (sr.confirm)
                {
                    ComboBox cb = sender as ComboBox;
                    int samplerate = cb.SelectedIndex;
                    if ((samplerate >= 0) && (globaldevicedata.hdev != 0))
                        fnIntCommand(globaldevicedata.hdev, CMD.SAMPLERATE, sr.allamplifiers ? 1 : 0, 0, samplerate);
                }
            }
            SetSamplerate();
        }

        /// <summary>
        /// The strings must match the combo box items added in CheckAmpDriveControls. Text that
        /// matches no item maps to NORMAL.
        /// </summary>
        private AMPMODE convertAmpmodeStringToAmpmodeEnum(string str)
        {
            if (str == "NORMAL") return AMPMODE.NORMAL;
            else if (str == "BRIDGE") return AMPMODE.BRIDGED;
            else if (str == "PAR-BRIDGE") return AMPMODE.PAR_BRIDGE;
            else if (str == "PARALLEL") return AMPMODE.PARALLEL;
            else return AMPMODE.NORMAL;
        }
        /// <summary>
        /// The reverse mapping returns an empty string for any value outside the enum, which
        /// matches no combo box item.
        /// </summary>
        private string convertAmpmodeEnumToAmpmodeString(AMPMODE value)
        {
            if (value == AMPMODE.NORMAL) return "NORMAL";
            else if (value == AMPMODE.BRIDGED) return "BRIDGE";
            else if (value == AMPMODE.PAR_BRIDGE) return "PAR-BRIDGE";
            else if (value == AMPMODE.PARALLEL) return "PARALLEL";
            else return "";
        }
        /// <summary>
        /// Text that matches no drive item maps to Low-Z.
        /// </summary>
        private AMPDRIVE convertAmpdriveStringToAmpdriveEnum(string str)
        {
            if (str == "Low-Z") return AMPDRIVE.LO_Z;
            else if (str == "70V") return AMPDRIVE._70V;
            else if (str == "100V") return AMPDRIVE._100V;
            else if (str == "140V") return AMPDRIVE._140V;
            else if (str == "200V") return AMPDRIVE._200V;
            else return AMPDRIVE.LO_Z;
        }
        private string convertAmpdriveEnumToAmpdriveString(AMPDRIVE value)
        {
            if(value == AMPDRIVE.LO_Z) return "Low-Z";
            else if(value == AMPDRIVE._70V) return "70V";
            else if(value == AMPDRIVE._100V) return "100V";
            else if(value == AMPDRIVE._140V) return "140V";
            else if(value == AMPDRIVE._200V) return "200V";
            else return "";
        }

        /// <summary>
        /// A mode change asks for confirmation first. On Yes, the method sets the channel
        /// visibility for the new mode and sends it, addressed to the pair base, or to the
        /// group-of-four base for PAR-BRIDGE. For example, c = 3 in NORMAL sends channel 2, and c =
        /// 6 in PAR-BRIDGE sends channel 4. On No, it reselects the stored mode with events off, so
        /// this handler does not run again for the reverted selection.
        /// </summary>
        private void modectrl_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (m_events_enabled)
            {
                ComboBox modectrl = sender as ComboBox;
                string str = modectrl.SelectedValue as string;
                int c = int.Parse(modectrl.Tag.ToString());
                int autohidechannel = c;
                if (MessageBox.Show("NOTE: Changing the Mode requires rewiring your speakers!\n\nAre you sure?",
                        "Amplifier Mode Change ", MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No) == MessageBoxResult.Yes)
                {
                    AMPMODE ampmode = convertAmpmodeStringToAmpmodeEnum(str);
                    switch (ampmode)
                    {
                        case AMPMODE.NORMAL:
                            {
                                autohidechannel = (c / 2) * 2;
                                ShowChannelVLDData(autohidechannel, true);
                                ShowChannelVLDData(autohidechannel + 1, true);

                                // ampmode has not been updated yet, so this tests whether the pair
                                // was PAR_BRIDGE (3) before the change. If so, the second pair of
                                // the former group of four becomes visible again. For example, c =
                                // 0 going to BRIDGE shows 0, hides 1 and shows 2, and shows 3 only
                                // if ampmode[1] is 0.
                                if ((globaldevicedata.configuration.ampmode[autohidechannel / 2] == 0x03))
                                {
                                    // show stereo input VLD also
                                    ShowChannelVLDData(autohidechannel + 2, true);
                                    ShowChannelVLDData(autohidechannel + 3, (globaldevicedata.configuration.ampmode[(autohidechannel + 2) / 2] == 0));
                                }
                            }
                            break;

                        case AMPMODE.BRIDGED:
                            {
                                autohidechannel = (c / 2) * 2;
                                ShowChannelVLDData(autohidechannel, true);
                                ShowChannelVLDData(autohidechannel + 1, false);

                                if ((globaldevicedata.configuration.ampmode[autohidechannel / 2] == 0x03))
                                {
                                    // show stereo input VLD also
                                    ShowChannelVLDData(autohidechannel + 2, true);
                                    ShowChannelVLDData(autohidechannel + 3, (globaldevicedata.configuration.ampmode[(autohidechannel + 2) / 2] == 0));
                                }
                            }
                            break;

                        case AMPMODE.PARALLEL:
                            {
                                autohidechannel = (c / 2) * 2;
                                ShowChannelVLDData(autohidechannel, true);
                                ShowChannelVLDData(autohidechannel + 1, false);

                                if ((globaldevicedata.configuration.ampmode[autohidechannel / 2] == 0x03))
                                {
                                    // show stereo input VLD also
                                    ShowChannelVLDData(autohidechannel + 2, true);
                                    ShowChannelVLDData(autohidechannel + 3, (globaldevicedata.configuration.ampmode[(autohidechannel + 2) / 2] == 0));
                                }
                            }
                            break;

                        case AMPMODE.PAR_BRIDGE:
                            {
                                autohidechannel = (c / 4) * 4;
                                ShowChannelVLDData(autohidechannel, true);
                                ShowChannelVLDData(autohidechannel + 1, false);
                                ShowChannelVLDData(autohidechannel + 2, false);
                                ShowChannelVLDData(autohidechannel + 3, false);
                            }
                            break;
                    }

                    if (globaldevicedata.hdev != 0)
                        fnIntCommand(globaldevicedata.hdev, CMD.AMPMODE, autohidechannel, 0, (int)ampmode);
                }
                else
                {
                    m_events_enabled = false;
                    string currentmode = convertAmpmodeEnumToAmpmodeString((AMPMODE)globaldevicedata.configuration.ampmode[c / 2]);
                    modectrls[c].SelectedValue = currentmode;
                    m_events_enabled = true;
                }
            }
        }

        /// <summary>
        /// A drive change is sent immediately, with no confirmation and no update of the stored
        /// configuration. The gain control's enabled state follows only when CheckAmpGainControls
        /// next runs from one of the setters.
        /// </summary>
        private void drivectrl_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (m_events_enabled)
            {
                ComboBox drivectrl = sender as ComboBox;
                string str = drivectrl.SelectedValue as string;
                int c = int.Parse(drivectrl.Tag.ToString());
                AMPDRIVE ampdrive = convertAmpdriveStringToAmpdriveEnum(str);
                if (globaldevicedata.hdev != 0)
                    fnIntCommand(globaldevicedata.hdev, CMD.AMPDRIVE, c, 0, (int)ampdrive);
            }
        }

        /// <summary>
        /// Leaving the gain box reverts any uncommitted typing to the stored gain for the control's
        /// Tag channel.
        /// </summary>
        private void ampgainctrl_LostFocus(object sender, RoutedEventArgs e)
        {
            ampgain_ValueCancelled(sender, e);
        }
    }
}
