/*
 * A WPF panel that shows a DSP device's status and settings and sends the user's edits back to it.
 * Every value lives in the shared globaldevicedata object: OnTimer re-reads the configuration and
 * device-setting blocks through DeviceInterface.DeviceMessage and repaints the controls, and
 * IsVisibleChanged repaints from the cached copy. Edits go back either as a whole DEVICESETTING
 * write or as a keyword request placed in globaldevicedata.mr, with its payload copied into the
 * buffer at mr.lParam. The enable_events flag is cleared while code sets combo boxes, so their
 * SelectionChanged handlers do not echo the device's own values back to it.
 */
using System;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using System.Runtime.InteropServices;

using System.Globalization;

using QuasaRel;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for ConfigurationWindow.xaml
    /// </summary>
    public partial class ConfigurationWindow : UserControl
    {
        /// <summary>
        /// Shared device state: the handle, the cached configuration and device-setting structures,
        /// the keyword request block mr and the owner window. It must be assigned before the
        /// control becomes visible or any handler runs.
        /// </summary>
        public DEVICE globaldevicedata;

        private StringBuilder sb = new StringBuilder("");
        /// <summary>
        /// Receives preset titles that OnTimer reads for the GPI labels.
        /// </summary>
        private CharBuffer chBuffer = new CharBuffer();
        /// <summary>
        /// ASCII encoder for strings copied into the request buffer. It gives one byte per
        /// character, so the character count used as the copy length matches the encoded byte
        /// count.
        /// </summary>
        private System.Text.ASCIIEncoding enc = new System.Text.ASCIIEncoding();

        /// <summary>
        /// While false, the combo-box SelectionChanged handlers and the gain write-backs do
        /// nothing. This lets refresh code set SelectedIndex without sending the value back to the
        /// device.
        /// </summary>
        private bool enable_events;
        /// <summary>
        /// Single preset-picker window, reused while it is still loaded.
        /// </summary>
        private LoadPresetSelection presetdlg;

        /// <summary>
        /// GPI indicators and preset labels, indexed 0 to 4 in the same order as
        /// configuration.gpiconfig and the buttons' Tag values.
        /// </summary>
        private CheckBox[] gpileds = new CheckBox[5];
        private Label[] gpilabel = new Label[5];
        /// <summary>
        /// The two input-gain editors; index 0 and 1 match devicesetting.ic[0] and ic[1].
        /// </summary>
        private UpDownControl[] inputgain = new UpDownControl[2];

        public ConfigurationWindow()
        {
            InitializeComponent();

            // Puts the named XAML controls into arrays so the refresh loops and Tag-indexed
            // handlers can reach them by port or channel number.
            gpileds[0] = gpi1;
            gpilabel[0] = preset1;
            gpileds[1] = gpi2;
            gpilabel[1] = preset2;
            gpileds[2] = gpi3;
            gpilabel[2] = preset3;
            gpileds[3] = gpi4;
            gpilabel[3] = preset4;
            gpileds[4] = gpi5;
            gpilabel[4] = preset5;

            inputgain[0] = inputgain1;
            inputgain[1] = inputgain2;
        }
        
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Events stay disabled until the control is loaded, so XAML initialisation of
            // selections does not send writes.
            enable_events = true;
            sb.Capacity = 128;
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Repaints only when the control becomes visible and device data has been attached. It
            // uses the cached structures and sends no request to the device.
            if ((bool)e.NewValue && globaldevicedata != null)
            {
                sampleratelabel.Content = globaldevicedata.configuration.aessamplerate.ToString("F01", CultureInfo.InvariantCulture);
                modellabel.Content = globaldevicedata.configuration.devicetype;

                // The ip null check also guards the mac array, which is read alongside it.
                if (globaldevicedata.configuration.ip != null)
                {
                    ipaddresslabel.Content = globaldevicedata.configuration.ip[0] + "." + globaldevicedata.configuration.ip[1] + "." + globaldevicedata.configuration.ip[2] + "." + globaldevicedata.configuration.ip[3];
                    maclabel.Content = globaldevicedata.configuration.mac[0].ToString("X02") + "-" + globaldevicedata.configuration.mac[1].ToString("X02") + "-" + globaldevicedata.configuration.mac[2].ToString("X02") + "-" + globaldevicedata.configuration.mac[3].ToString("X02") + "-" + globaldevicedata.configuration.mac[4].ToString("X02") + "-" + globaldevicedata.configuration.mac[5].ToString("X02");
                }

                // Shows the third space-separated word of the revision string, but only when the
                // string has at least four words.
                string[] items = globaldevicedata.configuration.revision.Split(' ');
                if (items.Count() > 3)
                {
                    revisionlabel.Content = items[2];
                }

                // Splits uptime in seconds into days, hours, minutes and seconds. For example,
                // 90061 gives sec 1 and t 1501, then min 1 and t 25, then hrs 1 and t 1, so days
                // is 1 and the label reads "1d 01h 01m 01s".
                long t = globaldevicedata.configuration.uptime;
                long sec = t % 60; t = (t - sec) / 60;
                long min = t % 60; t = (t - min) / 60;
                long hrs = t % 24; t = (t - hrs) / 24;
                long days = t;
                uptimelabel.Content = days.ToString() + "d " + hrs.ToString("D02") + "h " + min.ToString("D02") + "m " + sec.ToString("D02") + "s";

                if (globaldevicedata.configuration.bits != null)
                {
                    // Bits 7, 6 and 5 of configuration.bits drive the three status indicators
                    // directly.
                    if (BIT.getonebit(ref globaldevicedata.configuration.bits, 7))
                        adcovflled.IsChecked = true;
                    else
                        adcovflled.IsChecked = false;

                    if (BIT.getonebit(ref globaldevicedata.configuration.bits, 6))
                        errorled.IsChecked = true;
                    else
                        errorled.IsChecked = false;

                    if (BIT.getonebit(ref globaldevicedata.configuration.bits, 5))
                        lockedled.IsChecked = true;
                    else
                        lockedled.IsChecked = false;

                    // GPI port i reads bit 7-i of configuration.gpi, so ports 1 to 5 use bits 7 to
                    // 3. The indicator is checked when that bit is clear.
                    for (int i = 0; i < 5; i++)
                    {
                        gpileds[i].IsChecked = !(BIT.getonebit(ref globaldevicedata.configuration.gpi, 7 - i));
                        gpilabel[i].Content = GetPresetFromIndex(globaldevicedata.configuration.gpiconfig[i]);
                    }

                }

                if (globaldevicedata.devicesetting.bits != null)
                {
                    // Events are off only while the combo indexes are set. The name text boxes
                    // that follow have no SelectionChanged handlers.
                    enable_events = false;

                    if (BIT.getonebit(ref globaldevicedata.devicesetting.bits, 5))
                        audioinput.SelectedIndex = 1;
                    else
                        audioinput.SelectedIndex = 0;
                    if (BIT.getonebit(ref globaldevicedata.devicesetting.bits, 4))
                        dampinglabel.SelectedIndex = 1;
                    else
                        dampinglabel.SelectedIndex = 0;

                    enable_events = true;
                    devicename.Text = globaldevicedata.devicesetting.name;
                    inputname1.Text = globaldevicedata.devicesetting.ic[0].name;
                    inputname2.Text = globaldevicedata.devicesetting.ic[1].name;
                    outputname1.Text = globaldevicedata.devicesetting.oc[0].name;
                    outputname2.Text = globaldevicedata.devicesetting.oc[1].name;
                    outputname3.Text = globaldevicedata.devicesetting.oc[2].name;
                    outputname4.Text = globaldevicedata.devicesetting.oc[3].name;
                    outputname5.Text = globaldevicedata.devicesetting.oc[4].name;
                    outputname6.Text = globaldevicedata.devicesetting.oc[5].name;
                }
            }
        }

        /// <summary>
        /// Mode 0 hides all DCMS controls. Mode 1 shows both the ID and the mask boxes. Any other
        /// value, including -1 when nothing is selected, shows the ID and hides the mask boxes.
        /// </summary>
        private void ShowDCMSControls(int mode)
        {
            if (mode == 0)
            {
                dcmsidlabel.Visibility = dcmsid.Visibility = dcmsmasklabel.Visibility = dcmsmaskD.Visibility = dcmsmaskA.Visibility = dcmsmaskB.Visibility = dcmsmask1.Visibility = dcmsmask2.Visibility = dcmsmask3.Visibility = dcmsmask4.Visibility = dcmsmask5.Visibility = dcmsmask6.Visibility = Visibility.Hidden;
            }
            else if (mode == 1)
            {
                dcmsidlabel.Visibility = dcmsid.Visibility = Visibility.Visible;
                dcmsmasklabel.Visibility = dcmsmaskD.Visibility = dcmsmaskA.Visibility = dcmsmaskB.Visibility = dcmsmask1.Visibility = dcmsmask2.Visibility = dcmsmask3.Visibility = dcmsmask4.Visibility = dcmsmask5.Visibility = dcmsmask6.Visibility = Visibility.Visible;
            }
            else // mode = 2
            {
                dcmsidlabel.Visibility = dcmsid.Visibility = Visibility.Visible;
                dcmsmasklabel.Visibility = dcmsmaskD.Visibility = dcmsmaskA.Visibility = dcmsmaskB.Visibility = dcmsmask1.Visibility = dcmsmask2.Visibility = dcmsmask3.Visibility = dcmsmask4.Visibility = dcmsmask5.Visibility = dcmsmask6.Visibility = Visibility.Hidden;
            }
        }

        /// <summary>
        /// Copies the DCMS settings from the cached device setting into the controls, then shows
        /// the controls that match the mode.
        /// </summary>
        private void SetDCMSInfo()
        {
            enable_events = false;
            // Each mask box is checked when its bit is clear: bit 0x80 of bits[0] for D, bit 0x04
            // of ic[n].bits[0] for the inputs, and bit 0x02 of oc[n].bits[1] for the outputs.
            dcmsmaskD.IsChecked = (globaldevicedata.devicesetting.bits[0] & 0x80) == 0 ? true : false;

            dcmsmaskA.IsChecked = (globaldevicedata.devicesetting.ic[0].bits[0] & 0x04) == 0 ? true : false;
            dcmsmaskB.IsChecked = (globaldevicedata.devicesetting.ic[1].bits[0] & 0x04) == 0 ? true : false;

            dcmsmask1.IsChecked = (globaldevicedata.devicesetting.oc[0].bits[1] & 0x02) == 0 ? true : false;
            dcmsmask2.IsChecked = (globaldevicedata.devicesetting.oc[1].bits[1] & 0x02) == 0 ? true : false;
            dcmsmask3.IsChecked = (globaldevicedata.devicesetting.oc[2].bits[1] & 0x02) == 0 ? true : false;
            dcmsmask4.IsChecked = (globaldevicedata.devicesetting.oc[3].bits[1] & 0x02) == 0 ? true : false;
            dcmsmask5.IsChecked = (globaldevicedata.devicesetting.oc[4].bits[1] & 0x02) == 0 ? true : false;
            dcmsmask6.IsChecked = (globaldevicedata.devicesetting.oc[5].bits[1] & 0x02) == 0 ? true : false;

            dcmsid.Text = globaldevicedata.devicesetting.bits[1].ToString();
            // The mode is bits 5 to 6 of bits[0]. For example, 0x40 gives (0x40 >> 5) & 3 = 2.
            int i = (globaldevicedata.devicesetting.bits[0] >> 5) & 3;
            dcmsmode.SelectedIndex = i;
            // Events are turned back on before ShowDCMSControls, which only changes visibility and
            // raises no selection event.
            enable_events = true;
            ShowDCMSControls(i);
        }

        /// <summary>
        /// Periodic poll. It reads the configuration block and then the device-setting block, and
        /// repaints each one only when its read returns 1. Any exception ends the poll without a
        /// message, and the method returns 0 in every case. Neither argument is used.
        /// </summary>
        public int OnTimer(int wParam, int lParam)
        {
            try
            {
                if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.MCONFIGURATION, 0, 0, ref globaldevicedata.configuration) == 1)
                {
                    sampleratelabel.Content = globaldevicedata.configuration.aessamplerate.ToString("F01", CultureInfo.InvariantCulture);
                    modellabel.Content = globaldevicedata.configuration.devicetype;

                    // Unlike the visibility refresh, this path does not null-check ip, mac or
                    // bits. An exception here is caught below and skips the rest of the poll.
                    ipaddresslabel.Content = globaldevicedata.configuration.ip[0] + "." + globaldevicedata.configuration.ip[1] + "." + globaldevicedata.configuration.ip[2] + "." + globaldevicedata.configuration.ip[3];
                    maclabel.Content = globaldevicedata.configuration.mac[0].ToString("X02") + "-" + globaldevicedata.configuration.mac[1].ToString("X02") + "-" + globaldevicedata.configuration.mac[2].ToString("X02") + "-" + globaldevicedata.configuration.mac[3].ToString("X02") + "-" + globaldevicedata.configuration.mac[4].ToString("X02") + "-" + globaldevicedata.configuration.mac[5].ToString("X02");

                    string[] items = globaldevicedata.configuration.revision.Split(' ');
                    if (items.Count() > 3)
                    {
                        revisionlabel.Content = items[2];
                    }


                    long t = globaldevicedata.configuration.uptime;
                    long sec = t % 60; t = (t - sec) / 60;
                    long min = t % 60; t = (t - min) / 60;
                    long hrs = t % 24; t = (t - hrs) / 24;
                    long days = t;
                    uptimelabel.Content = days.ToString() + "d " + hrs.ToString("D02") + "h " + min.ToString("D02") + "m " + sec.ToString("D02") + "s";

                    if (BIT.getonebit(ref globaldevicedata.configuration.bits, 7) == true)
                        adcovflled.IsChecked = true;
                    else
                        adcovflled.IsChecked = false;

                    if (BIT.getonebit(ref globaldevicedata.configuration.bits, 6) == true)
                        errorled.IsChecked = true;
                    else
                        errorled.IsChecked = false;

                    if (BIT.getonebit(ref globaldevicedata.configuration.bits, 5) == true)
                        lockedled.IsChecked = true;
                    else
                        lockedled.IsChecked = false;

                    for (int i = 0; i < 5; i++)
                    {
                        gpileds[i].IsChecked = !(BIT.getonebit(ref globaldevicedata.configuration.gpi, 7 - i));
                        gpilabel[i].Content = GetPresetFromIndex(globaldevicedata.configuration.gpiconfig[i]);
                        // For an assigned port, the preset title is fetched and appended to the
                        // code label, for example "F05 <title>".
                        if (globaldevicedata.configuration.gpiconfig[i] > 0)
                        {
                            chBuffer.s = "";

                            int nDataType;
                            int nIndex = 0;

                            // Codes above 30 are F presets, sent as data type 2 with index
                            // code-31. Codes 1 to 30 are U presets, sent as type 1 with index
                            // code-1. For example, code 35 gives type 2, index 4, and label F05.
                            if (globaldevicedata.configuration.gpiconfig[i] > 30)
                            {
                                nIndex = globaldevicedata.configuration.gpiconfig[i] - 31;
                                nDataType = 2;
                            }
                            else
                            {
                                nIndex = globaldevicedata.configuration.gpiconfig[i] - 1;
                                nDataType = 1;
                            }

                            if (globaldevicedata.configuration.gpiconfig[i] != 0 &&
                                DeviceInterface.DeviceMessage(globaldevicedata.hdev,
                                REQUESTTYPE.READ, PARAMETER.PRESETTITLE, nDataType,
                                nIndex, ref chBuffer) == 1)
                            {
                                gpilabel[i].Content += " " + chBuffer.s;
                            }
                        }
                    }
                }

                // The device-setting read replaces the whole cached structure, including the gains
                // and names that the text boxes show.
                if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.DEVICESETTING, 0, 0, ref globaldevicedata.devicesetting) == 1)
                {
                    enable_events = false;

                    if (BIT.getonebit(ref globaldevicedata.devicesetting.bits, 5))
                        audioinput.SelectedIndex = 1;
                    else
                        audioinput.SelectedIndex = 0;
                    if (BIT.getonebit(ref globaldevicedata.devicesetting.bits, 4))
                        dampinglabel.SelectedIndex = 1;
                    else
                        dampinglabel.SelectedIndex = 0;

                    // The gain boxes are rewritten while events are off, so the gain handlers'
                    // event check does not send them back.
                    inpgain(0, globaldevicedata.devicesetting.ic[0].audio_gain);
                    inpgain(1, globaldevicedata.devicesetting.ic[1].audio_gain);

                    enable_events = true;
                    devicename.Text = globaldevicedata.devicesetting.name;
                    inputname1.Text = globaldevicedata.devicesetting.ic[0].name;
                    inputname2.Text = globaldevicedata.devicesetting.ic[1].name;
                    outputname1.Text = globaldevicedata.devicesetting.oc[0].name;
                    outputname2.Text = globaldevicedata.devicesetting.oc[1].name;
                    outputname3.Text = globaldevicedata.devicesetting.oc[2].name;
                    outputname4.Text = globaldevicedata.devicesetting.oc[3].name;
                    outputname5.Text = globaldevicedata.devicesetting.oc[4].name;
                    outputname6.Text = globaldevicedata.devicesetting.oc[5].name;

                    // Runs last because it reads the device setting that was just fetched.
                    SetDCMSInfo();

                }

            }
            catch (Exception)
            {
            }

            return 0;
        }

        /// <summary>
        /// Sends the selected index (0 or 1) as an integer under the "AudioInput" keyword. The
        /// integer goes into the buffer at mr.lParam, and the request is issued as a FUNCTION call
        /// carrying mr.
        /// </summary>
        private void audioinput_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)
            {
                globaldevicedata.mr.request = REQUESTTYPE.WRITE;
                globaldevicedata.mr.type = MDATATYPE.TYPE_INT;
                globaldevicedata.mr.idc = 0;
                globaldevicedata.mr.pszKeyword = "AudioInput";
                int idx = audioinput.SelectedIndex;
                Marshal.WriteInt32(globaldevicedata.mr.lParam, idx);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
            }
        }

        /// <summary>
        /// Same keyword write as audioinput, using "AnalogDamp". The refresh code sets this combo
        /// from bit 4 of devicesetting.bits.
        /// </summary>
        private void dampinglabel_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)
            {
                globaldevicedata.mr.request = REQUESTTYPE.WRITE;
                globaldevicedata.mr.type = MDATATYPE.TYPE_INT;
                globaldevicedata.mr.idc = 0;
                globaldevicedata.mr.pszKeyword = "AnalogDamp";
                int idx = dampinglabel.SelectedIndex;
                Marshal.WriteInt32(globaldevicedata.mr.lParam, idx);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
            }
        }


        /// <summary>
        /// Return or Tab commits the name. Escape restores the cached name. Handling the key keeps
        /// Tab from moving focus before the write.
        /// </summary>
        private void devicename_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if ((e.Key == Key.Return) || (e.Key == Key.Tab))
            {
                e.Handled = true;

                globaldevicedata.mr.request = REQUESTTYPE.WRITE;
                globaldevicedata.mr.type = MDATATYPE.TYPE_STRING;
                globaldevicedata.mr.idc = 0;
                globaldevicedata.mr.pszKeyword = "Name";
                // The name is sent as NUL-terminated ASCII copied into the request buffer.
                // Characters outside ASCII are encoded as '?'.
                string s = devicename.Text + '\0';
                Marshal.Copy(enc.GetBytes(s), 0, globaldevicedata.mr.lParam, s.Length);
                if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr) == 1)
                {
                    return;
                }
            }
            else if (e.Key == Key.Escape)
            {
                e.Handled = true;
                // Escape restores the last name read from the device.
                devicename.Text = globaldevicedata.devicesetting.name;
            }
        }
        /// <summary>
        /// When focus leaves, the box shows the cached name. Edits not committed with Return or Tab
        /// are dropped, and a committed name appears once OnTimer reads it back.
        /// </summary>
        private void devicename_LostFocus(object sender, RoutedEventArgs e)
        {
            TextBox t = sender as TextBox;
            t.Text = globaldevicedata.devicesetting.name;
        }

        /// <summary>
        /// The text box's Tag holds the input channel index (0 or 1). Commit stores the new name in
        /// the cached device setting and writes the whole structure back.
        /// </summary>
        private void input_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            int index;
            TextBox tb = sender as TextBox;
            index = Int32.Parse(tb.Tag.ToString());

            if ((e.Key == Key.Return) || (e.Key == Key.Tab))
            {
                e.Handled = true;
                globaldevicedata.devicesetting.ic[index].name = (sender as System.Windows.Controls.TextBox).Text;
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.DEVICESETTING, 0, 0, ref globaldevicedata.devicesetting);
            }
            else if (e.Key == Key.Escape)
            {
                e.Handled = true;
                tb.Text = globaldevicedata.devicesetting.ic[index].name;
            }
        }
        /// <summary>
        /// Shows the cached name again when focus leaves. The ic null check covers the case where
        /// no device setting has been read yet.
        /// </summary>
        private void inputname_LostFocus(object sender, RoutedEventArgs e)
        {
            int index;
            if (globaldevicedata.devicesetting.ic != null)
            {
                TextBox t = sender as TextBox;
                index = Int32.Parse((sender as System.Windows.Controls.TextBox).Tag.ToString());
                t.Text = globaldevicedata.devicesetting.ic[index].name;
            }
        }

        /// <summary>
        /// Same commit and cancel logic as the input names, for the six output channels. Tag holds
        /// the index 0 to 5.
        /// </summary>
        private void output_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            int index = Int32.Parse((sender as System.Windows.Controls.TextBox).Tag.ToString());

            if ((e.Key == Key.Return) || (e.Key == Key.Tab))
            {
                e.Handled = true;
                globaldevicedata.devicesetting.oc[index].name = (sender as System.Windows.Controls.TextBox).Text;
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.DEVICESETTING, 0, 0, ref globaldevicedata.devicesetting);
            }
            else if (e.Key == Key.Escape)
            {
                e.Handled = true;
                (sender as System.Windows.Controls.TextBox).Text = globaldevicedata.devicesetting.oc[index].name;
            }
        }
        /// <summary>
        /// Shows the cached output name again when focus leaves, if output data exists.
        /// </summary>
        private void outputname_LostFocus(object sender, RoutedEventArgs e)
        {
            int index;
            if (globaldevicedata.devicesetting.oc != null)
            {
                TextBox t = sender as TextBox;
                index = Int32.Parse((sender as System.Windows.Controls.TextBox).Tag.ToString());
                t.Text = globaldevicedata.devicesetting.oc[index].name;
            }
        }


        /// <summary>
        /// Turns a stored GPI code into its label: above 30 gives F plus code-30, 1 to 30 gives U
        /// plus the code, and 0 or below gives "-". For example, 31 gives "F01", 7 gives "U07" and
        /// 0 gives "-".
        /// </summary>
        private string GetPresetFromIndex(int idx)
        {
            if (idx > 30) return "F" + (idx - 30).ToString("D02");
            else if (idx > 0) return "U" + idx.ToString("D02");
            else return "-";
        }

        /// <summary>
        /// Clears one GPI slot and then sends all five slots as one list, because the
        /// GPIConfiguration keyword takes the whole list.
        /// </summary>
        private void delgpifunc_Click(object sender, RoutedEventArgs e)
        {
            int index = Int32.Parse((sender as System.Windows.Controls.Button).Tag.ToString());

            gpilabel[index].Content = "-";
            globaldevicedata.configuration.gpiconfig[index] = 0;
            globaldevicedata.mr.request = REQUESTTYPE.WRITE;
            globaldevicedata.mr.type = MDATATYPE.TYPE_STRING;
            globaldevicedata.mr.idc = 0;
            globaldevicedata.mr.pszKeyword = "GPIConfiguration";
            // Example: codes {1, 0, 35, 0, 0} produce "U01,-,F05,-,-," followed by a NUL
            // terminator.
            string s = GetPresetFromIndex(globaldevicedata.configuration.gpiconfig[0]) + "," +
                GetPresetFromIndex(globaldevicedata.configuration.gpiconfig[1]) + "," +
                GetPresetFromIndex(globaldevicedata.configuration.gpiconfig[2]) + "," +
                GetPresetFromIndex(globaldevicedata.configuration.gpiconfig[3]) + "," +
                GetPresetFromIndex(globaldevicedata.configuration.gpiconfig[4]) + ",\0";
            Marshal.Copy(enc.GetBytes(s), 0, globaldevicedata.mr.lParam, s.Length);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);

        }

        /// <summary>
        /// Opens the preset picker for the GPI port in the button's Tag, creating it only when none
        /// exists or the old one has been unloaded. The port index goes to the dialog as value and
        /// comes back to LoadPreset.
        /// </summary>
        private void addgifunc_Click(object sender, RoutedEventArgs e)
        {
            int index = Int32.Parse((sender as System.Windows.Controls.Button).Tag.ToString());

            if (presetdlg == null || !presetdlg.IsLoaded)
            {
                presetdlg = new LoadPresetSelection();
                presetdlg.Owner = (Window)globaldevicedata.mainwindow;
                presetdlg.globaldevicedata = globaldevicedata;

                presetdlg.ShowInTaskbar = false;

                presetdlg.Preset = LoadPreset;

                // Places the new dialog 50 pixels right of and below the mouse position, measured
                // from the owner window's corner.
                Point p = Mouse.GetPosition(presetdlg.Owner);
                presetdlg.Left = p.X + presetdlg.Owner.Left + 50;
                presetdlg.Top = p.Y + presetdlg.Owner.Top + 50;
                // The dialog shares the owner's resources, so it uses the same styles.
                presetdlg.Resources = presetdlg.Owner.Resources;


                presetdlg.u.IsChecked = false;
                presetdlg.f.IsChecked = true;
            }
            presetdlg.value = index;
            presetdlg.Title = "Preset Recall for Port" + (index + 1).ToString();
            presetdlg.Show();
        }
        /// <summary>
        /// Callback from the preset picker. p is a code such as "U05" or "F12", l is the picker's
        /// label whose content is appended, and value is the GPI port index.
        /// </summary>
        private void LoadPreset(LoadPresetSelection sender, string p, ref Label l, int value)
        {
            int order;
            // The label is updated before the code is checked, so it changes even when the code is
            // then rejected.
            gpilabel[value].Content = p + " " + l.Content;
            if ((p[0] == 'u') || (p[0] == 'U'))
            {
                // U codes 1 to 30 are stored unchanged. F codes 1 to 60 are stored as order+30 (31
                // to 90), which matches how GetPresetFromIndex decodes them. For example, "F12" is
                // stored as 42.
                if (int.TryParse(p.Substring(1), out order))
                {
                    if ((order > 0) && (order <= 30))
                        globaldevicedata.configuration.gpiconfig[value] = (short)order;
                    else return;
                }
            }
            else if ((p[0] == 'f') || (p[0] == 'F'))
            {
                // An out-of-range number returns without sending. A number part that does not
                // parse leaves the slot unchanged, and the list is still sent.
                if (int.TryParse(p.Substring(1), out order))
                {
                    if ((order > 0) && (order <= 60))
                        globaldevicedata.configuration.gpiconfig[value] = (short)(order + 30);
                    else return;
                }
            }
            else return;

            // Rebuilds and sends the full five-slot GPIConfiguration list, in the same format as
            // delgpifunc.
            globaldevicedata.mr.request = REQUESTTYPE.WRITE;
            globaldevicedata.mr.type = MDATATYPE.TYPE_STRING;
            globaldevicedata.mr.idc = 0;
            globaldevicedata.mr.pszKeyword = "GPIConfiguration";
            string s = GetPresetFromIndex(globaldevicedata.configuration.gpiconfig[0]) + "," +
                GetPresetFromIndex(globaldevicedata.configuration.gpiconfig[1]) + "," +
                GetPresetFromIndex(globaldevicedata.configuration.gpiconfig[2]) + "," +
                GetPresetFromIndex(globaldevicedata.configuration.gpiconfig[3]) + "," +
                GetPresetFromIndex(globaldevicedata.configuration.gpiconfig[4]) + ",\0";
            Marshal.Copy(enc.GetBytes(s), 0, globaldevicedata.mr.lParam, s.Length);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);

        }

        /// <summary>
        /// Sends the DCMS mask as a string with one character for each checked box, in the fixed
        /// order D, A, B, 1 to 6. For example, D, A and 3 checked gives "DA3" plus a NUL. The
        /// request uses the dcmsmaskID stored in the shared data.
        /// </summary>
        private void dcmsmask_Click(object sender, RoutedEventArgs e)
        {
            CheckBox cb = sender as CheckBox;
            int index = Int32.Parse((sender as System.Windows.Controls.CheckBox).Tag.ToString());

            globaldevicedata.mr.request = REQUESTTYPE.WRITE;
            globaldevicedata.mr.type = MDATATYPE.TYPE_STRING;
            globaldevicedata.mr.idc = globaldevicedata.dcmsmaskID;


            String sData = "";

            if (dcmsmaskD.IsChecked == true)
                sData += 'D';

            if (dcmsmaskA.IsChecked == true)
                sData += 'A';

            if (dcmsmaskB.IsChecked == true)
                sData += 'B';

            if (dcmsmask1.IsChecked == true)
                sData += '1';

            if (dcmsmask2.IsChecked == true)
                sData += '2';

            if (dcmsmask3.IsChecked == true)
                sData += '3';

            if (dcmsmask4.IsChecked == true)
                sData += '4';

            if (dcmsmask5.IsChecked == true)
                sData += '5';

            if (dcmsmask6.IsChecked == true)
                sData += '6';

            sData += '\0';
            Marshal.Copy(enc.GetBytes(sData), 0, globaldevicedata.mr.lParam, sData.Length);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);

        }

        /// <summary>
        /// Ignored while the refresh code is setting the mode. Otherwise it updates visibility,
        /// patches the cached bits and sends the new mode.
        /// </summary>
        private void dcmsmode_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (!enable_events)
                return;

            int idx = dcmsmode.SelectedIndex;
            ShowDCMSControls(idx);
            globaldevicedata.mr.request = REQUESTTYPE.WRITE;
            globaldevicedata.mr.type = MDATATYPE.TYPE_INT;
            globaldevicedata.mr.idc = globaldevicedata.dcmsmodeID;

            // Stores the mode in bits 5 to 6 of bits[0] and keeps the other bits, so SetDCMSInfo
            // reads back the same mode. For example, idx 1 with bits[0] 0x41 gives (0x41 & ~0x60)
            // | 0x20 = 0x21.
            globaldevicedata.devicesetting.bits[0] = (byte)((globaldevicedata.devicesetting.bits[0] & ~0x60) | ((byte)((idx & 3) << 5)));

            Marshal.WriteInt32(globaldevicedata.mr.lParam, idx);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
        }

        /// <summary>
        /// Shows the cached DCMS ID again when focus leaves, dropping uncommitted edits.
        /// </summary>
        private void dcmsid_LostFocus(object sender, RoutedEventArgs e)
        {
            TextBox tb = sender as TextBox;
            tb.Text = globaldevicedata.devicesetting.bits[1].ToString();
        }

        /// <summary>
        /// Return or Tab sends the typed ID if it is an integer from 0 to 255. Otherwise the box
        /// shows the cached ID (bits[1]) again. Escape restores the cached ID.
        /// </summary>
        private void dcmsid_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if ((e.Key == Key.Return) || (e.Key == Key.Tab))
            {
                e.Handled = true;
                globaldevicedata.mr.request = REQUESTTYPE.WRITE;
                globaldevicedata.mr.type = MDATATYPE.TYPE_INT;
                globaldevicedata.mr.idc = globaldevicedata.dcmsidID;
                int id;
                try
                {
                    // Convert.ToInt32 throws on text that is empty, not a number or out of Int32
                    // range. The catch below handles this by restoring the cached value.
                    id = Convert.ToInt32(dcmsid.Text);
                    if (id >= 0 && id <= 255)
                    {
                        Marshal.WriteInt32(globaldevicedata.mr.lParam, id);
                        if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr) == 1) { }

                    }
                    else
                    {
                        dcmsid.Text = globaldevicedata.devicesetting.bits[1].ToString();
                    }
                }
                catch (Exception)
                {
                    dcmsid.Text = globaldevicedata.devicesetting.bits[1].ToString();
                }

            }
            else if (e.Key == Key.Escape)
            {
                e.Handled = true;
                dcmsid.Text = globaldevicedata.devicesetting.bits[1].ToString();
            }
        }

        /// <summary>
        /// Extracts a number from text such as "-3,5 dB". Digits, '.', '-' and ',' are kept, with
        /// ',' turned into '.'. Spaces are skipped, and scanning stops at the first other
        /// character. The example gives "-3.5", parsed with invariant culture. Returns false and
        /// sets fval to 0 when nothing parsable remains.
        /// </summary>
        private bool GetGainFromString(ref string s, out float fval)
        {
            fval = 0f;
            string t = "";
            foreach (char c in s)
            {
                if (((c >= '0') && (c <= '9')) || (c == '.') || (c == ',') || (c == '-'))
                {
                    if (c == ',')
                        t += '.';
                    else
                        t += c;
                }
                else if (c != ' ') break;
            }
            if (float.TryParse(t, System.Globalization.NumberStyles.AllowLeadingWhite | System.Globalization.NumberStyles.AllowTrailingWhite | System.Globalization.NumberStyles.AllowLeadingSign | System.Globalization.NumberStyles.AllowDecimalPoint | System.Globalization.NumberStyles.AllowThousands | System.Globalization.NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out fval))
                return true;
            return false;
        }

        /// <summary>
        /// Rounds the gain to one decimal place, shows it with a " dB" suffix and stores the
        /// rounded value in the cached device setting. It does not send anything to the device.
        /// </summary>
        private void inpgain(int c, float fval)
        {
            fval = (float)Math.Round(fval, 1);
            ((TextBox)inputgain[c]).Text = fval.ToString(CultureInfo.InvariantCulture) + " dB";
            globaldevicedata.devicesetting.ic[c].audio_gain = fval;
        }

        /// <summary>
        /// Lowers the gain by 0.1 dB and clamps it to -60 to 12 dB. For example, "-60.0 dB" gives
        /// -60.1, which is clamped to -60. The whole device setting is written only while events
        /// are enabled. If the text cannot be parsed, the box shows the stored gain again.
        /// </summary>
        private void inputgain_ValueDown(object sender, RoutedEventArgs e)
        {
            UpDownControl u = sender as UpDownControl;
            int index = Int32.Parse(u.Tag.ToString());
            float fval;
            string s = ((TextBox)inputgain[index]).Text;
            if (GetGainFromString(ref s, out fval))
            {
                fval -= 0.1f;
                if (fval < -60f) fval = -60f;
                else if (fval > 12f) fval = 12f;
                inpgain(index, fval);
                if (enable_events)
                    DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.DEVICESETTING, 0, 0, ref globaldevicedata.devicesetting);
            }
            else
                inpgain(index, globaldevicedata.devicesetting.ic[index].audio_gain);

        }
        /// <summary>
        /// Raises the gain by 0.1 dB, with the same clamp, write and fallback as ValueDown. For
        /// example, "11.95 dB" gives 12.05, which is clamped to 12.
        /// </summary>
        private void inputgain_ValueUp(object sender, RoutedEventArgs e)
        {
            UpDownControl u = sender as UpDownControl;
            int index = Int32.Parse(u.Tag.ToString());
            float fval;
            string s = ((TextBox)inputgain[index]).Text;
            if (GetGainFromString(ref s, out fval))
            {
                fval += 0.1f;
                if (fval < -60f) fval = -60f;
                else if (fval > 12f) fval = 12f;
                inpgain(index, fval);
                if (enable_events)
                    DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.DEVICESETTING, 0, 0, ref globaldevicedata.devicesetting);
            }
            else
                inpgain(index, globaldevicedata.devicesetting.ic[index].audio_gain);

        }
        /// <summary>
        /// Applies typed text directly: it parses, clamps to -60 to 12 dB, rounds and writes. For
        /// example, "20" becomes 12. If the text cannot be parsed, the box shows the stored gain
        /// again.
        /// </summary>
        private void inputgain_ValueChanged(object sender, RoutedEventArgs e)
        {
            UpDownControl u = sender as UpDownControl;
            int index = Int32.Parse(u.Tag.ToString());
            float fval;
            string s = ((TextBox)inputgain[index]).Text;
            if (GetGainFromString(ref s, out fval))
            {
                if (fval < -60f) fval = -60f;
                else if (fval > 12f) fval = 12f;
                inpgain(index, fval);
                if (enable_events)
                    DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.DEVICESETTING, 0, 0, ref globaldevicedata.devicesetting);
            }
            else
                inpgain(index, globaldevicedata.devicesetting.ic[index].audio_gain);
        }
        /// <summary>
        /// Drops the edit by showing the stored gain again, without writing to the device.
        /// </summary>
        private void inputgain_ValueCancelled(object sender, RoutedEventArgs e)
        {
            UpDownControl u = sender as UpDownControl;
            int index = Int32.Parse(u.Tag.ToString());
            inpgain(index, globaldevicedata.devicesetting.ic[index].audio_gain);
        }

    }
}
