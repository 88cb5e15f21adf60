/*
 * Gives one output channel a compact panel: channel number or caption, mute, level, description
 * and LED-configuration checkboxes. Each user edit goes to the device through native command
 * functions addressed by globaldevicedata.hdev and Channel, and some edits also update the shared
 * per-channel arrays in globaldevicedata. The programmatic setters clear enable_events around
 * their changes, so the checkbox handlers do not echo those changes back to the device. For copy,
 * the channel's EQ, delay, crossover, dynamics, FIR, level, LED and description data is gathered
 * into a DSP struct, marshalled to raw bytes and placed on the clipboard. Paste reverses this and
 * hands each section to the matching per-channel control of the signal-flow window.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for MiniMiscControl.xaml
    /// </summary>
    public partial class MiniMiscControl : UserControl
    {
        /// <summary>
        /// Channel is zero-based, and the label shows Channel+1. Only assignments through the CLR
        /// setters below refresh chnr. Values set by bindings or styles call SetValue directly and
        /// skip the setters, and the Loaded handler then overwrites chnr with Caption.
        /// </summary>
        public static readonly DependencyProperty ChannelProperty = DependencyProperty.Register("Channel", typeof(int), typeof(MiniMiscControl), new FrameworkPropertyMetadata());
        public static readonly DependencyProperty CaptionProperty = DependencyProperty.Register("Caption", typeof(string), typeof(MiniMiscControl), new FrameworkPropertyMetadata());

        /// <summary>
        /// Shared device state that the owner must assign before any handler runs. Every handler
        /// dereferences it and indexes its per-channel arrays by Channel.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Last accepted level. The level box falls back to it on Escape, on unparsable input and
        /// on lost focus.
        /// </summary>
        private float level_;
        /// <summary>
        /// Set to false while code changes the checkboxes, so the Checked and Unchecked handlers
        /// return without sending commands.
        /// </summary>
        bool enable_events = true;
        /// <summary>
        /// Last committed description. Escape restores the text box to this value.
        /// </summary>
        public string description = "";

        [DllImport("TGXRemoteAmpsUI", EntryPoint = "fnPtrCommand")]
        static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref DSP.MROUTING ptr);

        [DllImport("TGXRemoteAmpsUI", EntryPoint = "fnIntCommand")]
        static extern int fnIntCommand(long h, CMD cmd, int c, int idx, int v);

        [DllImport("TGXRemoteAmpsUI", EntryPoint = "fnFloatCommand")]
        static extern int fnFloatCommand(long h, CMD cmd, int c, int idx, float v);

        /// <summary>
        /// Binds to the same native entry point as the MROUTING overload. The StringBuilder is
        /// marshalled as a character buffer, and passing null sends a null pointer.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI", EntryPoint = "fnPtrCommand")]
        static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, StringBuilder ptr);

        public int Channel
        {
            get
            {
                return (int)GetValue(ChannelProperty);
            }
            set
            {
                SetValue(ChannelProperty, value);
                // The Channel setter and the Caption setter both write chnr, so whichever was
                // assigned last decides what the label shows.
                chnr.Content = (Channel+1).ToString();
            }
        }

        public string Caption
        {
            get
            {
                return (string)GetValue(CaptionProperty);
            }
            set
            {
                SetValue(CaptionProperty, value);
                chnr.Content = value;
            }
        }

        /// <summary>
        /// String request for this channel's description keyword. Its fields and unmanaged buffer
        /// are filled in when the control loads.
        /// </summary>
        MREQUEST mr = new MREQUEST();

        public MiniMiscControl()
        {
            InitializeComponent();
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            mr.type = MDATATYPE.TYPE_STRING;
            mr.idc = 0;
            // For example, Channel 0 gives the keyword "Ch1.Description".
            mr.pszKeyword = "Ch" + (Channel + 1).ToString() + ".Description";
            // The 64-byte unmanaged buffer is allocated on the first Loaded event and reused
            // afterwards; this control never frees it.
            if (mr.lParam == IntPtr.Zero)
                mr.lParam = Marshal.AllocHGlobal(64);
            chnr.Content = Caption;
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue)
            {
                var v = Width;
            }
        }

        public void SetMute(int val)
        {
            enable_events = false;
            // Any nonzero value checks the box. Because events are suppressed, mute_Checked and
            // mute_Unchecked neither write globaldevicedata.mute nor send MUTE.
            mute.IsChecked = val != 0 ? true : false;
            enable_events = true;
        }

        public void SetLevel(float f)
        {
            level_ = f;
            // Shows one decimal with a '.' separator regardless of the UI culture, so
            // GetGainFromString can parse the text back. For example, -12.34 is shown as "-12.3".
            level.Text = f.ToString("F01", System.Globalization.CultureInfo.InvariantCulture);
        }

        public void SetDescription(string s)
        {
            // Updates only the field and the text box. No command is sent to the device.
            descriptionlabel.Text = description = s;
        }

        public void SetLeds()
        {
            enable_events = false;

            enable_events = true;
        }

        private void description_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Return or Tab commits the text, and marking the key handled keeps Tab from moving
            // focus. The committed text is stored as the new revert point and sent with the
            // DESCRIPTION command.
            if (e.Key == Key.Return || e.Key == Key.Tab)
            {
                e.Handled = true;

                description = descriptionlabel.Text;

                StringBuilder sb = new StringBuilder(description);
                fnPtrCommand(globaldevicedata.hdev, CMD.DESCRIPTION, Channel, 0, sb);
            }
            else
                if (e.Key == Key.Escape)
                {
                    e.Handled = true;

                    // Escape discards the edit by restoring the last committed description.
                    descriptionlabel.Text = description;
                }
        }

        private void description_LostFocus(object sender, RoutedEventArgs e)
        {
        }

        private void hi_Checked(object sender, RoutedEventArgs e)
        {
            if (!enable_events)
                return;

            // Each LED checkbox carries its bit index in Tag. For example, Tag "2" gives mask
            // 0x04. One handler serves both check states, because it reads IsChecked.
            int idx = int.Parse((sender as CheckBox).Tag.ToString());
            byte led = (byte)(1 << idx);

            // Clearing also masks with 0x0F, so the high nibble is dropped. For example, byte 0x15
            // with idx 0 becomes 0x15 & 0x0E = 0x04.
            if ((sender as CheckBox).IsChecked == true)
                globaldevicedata.configled[Channel][0] |= led;
            else
                globaldevicedata.configled[Channel][0] &= (byte)(~led & 0x0F);

            // Sends the whole LED byte of the channel, not just the changed bit.
            fnIntCommand(globaldevicedata.hdev, CMD.CONFIGLEDS, Channel, 0, globaldevicedata.configled[Channel][0]);
        }

        public void EnableLedConfiguration(bool b)
        {
        }

        private void imp_Click(object sender, RoutedEventArgs e)
        {
            // Import and export take the channel index from the control's own Tag, not from
            // Channel. Nothing is sent while hdev is 0.
            int idx = int.Parse(Tag.ToString());

            if (globaldevicedata.hdev != 0)
                fnPtrCommand(globaldevicedata.hdev, CMD.IMPORTSPEAKERSETTING, idx, 0, null);
        }

        private void exp_Click(object sender, RoutedEventArgs e)
        {
            int idx = int.Parse(Tag.ToString());

            if (globaldevicedata.hdev != 0)
                fnPtrCommand(globaldevicedata.hdev, CMD.EXPORTSPEAKERSETTING, idx, 0, null);
        }

        private void mute_Checked(object sender, RoutedEventArgs e)
        {
            if (enable_events)
            {
                // Mute state is kept as 1 or 0 in the shared array and sent with the MUTE command.
                // Unchecking sends 0 the same way.
                globaldevicedata.mute[Channel] = 1;
                fnIntCommand(globaldevicedata.hdev, CMD.MUTE, Channel, 0, globaldevicedata.mute[Channel]);
            }
        }

        private void mute_Unchecked(object sender, RoutedEventArgs e)
        {
            if (enable_events)
            {
                globaldevicedata.mute[Channel] = 0;
                fnIntCommand(globaldevicedata.hdev, CMD.MUTE, Channel, 0, globaldevicedata.mute[Channel]);
            }
        }

        #region Command

        /// <summary>
        /// The CanExecute handlers below always enable copying, and enable pasting only when the
        /// clipboard holds the matching format. The paste Executed handlers only mark the event
        /// handled, and the data transfer itself happens in the click handlers.
        /// </summary>
        public static RoutedCommand CopyOutputChannelCommand = new RoutedCommand("CopyOutputChannelCommand", typeof(MiniMiscControl));
        public static RoutedCommand PasteOutputChannelCommand = new RoutedCommand("PasteOutputChannelCommand", typeof(MiniMiscControl));
        public static RoutedCommand CopySpeakerSettingCommand = new RoutedCommand("CopySpeakerSettingCommand", typeof(MiniMiscControl));
        public static RoutedCommand PasteSpeakerSettingCommand = new RoutedCommand("PasteSpeakerSettingCommand", typeof(MiniMiscControl));

        public void CopyChannelCommandPreviewCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
        }

        public void CopyChannelCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyChannelCommandPreviewExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        public void CopyChannelCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        public void PasteChannelCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = Clipboard.ContainsData("OUTPUTCHANNELDATA");
        }

        public void PasteChannelCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        public void CopySpeakerSettingCommandPreviewCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
        }

        public void CopySpeakerSettingCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopySpeakerSettingCommandPreviewExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        public void CopySpeakerSettingCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        public void PasteSpeakerSettingCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = Clipboard.ContainsData("TGXSPEAKERSETTING");
        }

        public void PasteSpeakerSettingCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        private void pastechannel_Click(object sender, RoutedEventArgs e)
        {
            // Reads exactly the marshalled size of DSP.OUTPUTCHANNEL from the stream stored under
            // the channel clipboard format.
            MemoryStream ms = (MemoryStream)Clipboard.GetData("OUTPUTCHANNELDATA");

            DSP.OUTPUTCHANNEL ocd = new DSP.OUTPUTCHANNEL();
            Int32 size = Marshal.SizeOf(ocd);
            byte[] arr = new byte[size];
            ms.Read(arr, 0, size);

            // The bytes pass through a temporary unmanaged buffer because PtrToStructure needs a
            // pointer. The buffer is freed right away, since the rebuilt struct is a managed
            // object.
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.Copy(arr, 0, ptr, size);
            ocd = (DSP.OUTPUTCHANNEL)Marshal.PtrToStructure(ptr, typeof(DSP.OUTPUTCHANNEL));
            Marshal.FreeHGlobal(ptr);

            // Each section goes by ref to the same-channel EQ, delay, crossover, dynamics and FIR
            // controls of the signal-flow window.
            globaldevicedata.mainwindow.signalflowwindow.minichanneleq[Channel].PasteEQ(ref ocd.channeleqb);
            globaldevicedata.mainwindow.signalflowwindow.minioutputdelay[Channel].PasteDelay(ref ocd.channelmdly);

            globaldevicedata.mainwindow.signalflowwindow.minilinearrayeq[Channel].PasteEQ(ref ocd.arrayeqb);
            globaldevicedata.mainwindow.signalflowwindow.minilinearraydelay[Channel].PasteDelay(ref ocd.arraymdly);

            globaldevicedata.mainwindow.signalflowwindow.minixover[Channel].PasteXOver(ref ocd.xov);
            globaldevicedata.mainwindow.signalflowwindow.minidynamics[Channel].PasteDynamics(ref ocd.dynamics);
            globaldevicedata.mainwindow.signalflowwindow.minifir[Channel].PasteFir(ref ocd.firparameter);

            // Level and LED data are written to the shared arrays and shown here directly, without
            // a sibling control.
            globaldevicedata.level[Channel] = ocd.level;
            SetLevel(globaldevicedata.level[Channel]);
            globaldevicedata.configled[Channel] = ocd.configleds;
            SetLeds();

            description = ocd.description;
            // Passes the text through the shared StringBuilder. Setting Length to 64 truncates
            // longer text or pads it with '\0', and Replace then removes the padding. For example,
            // "Sub L" stays "Sub L", while a 70-character text keeps its first 64 characters. This
            // path updates the description only locally and sends no DESCRIPTION command.
            globaldevicedata.sb.Length = 0;
            globaldevicedata.sb.Append(description);
            globaldevicedata.sb.Length = 64;
            description = globaldevicedata.sb.ToString().Replace("\0", "");
            descriptionlabel.Text = description;
        }

        private void copychannel_Click(object sender, RoutedEventArgs e)
        {
            DSP.OUTPUTCHANNEL ocd = new DSP.OUTPUTCHANNEL();

            // The channel EQ bank copies all 10 bands from channeleqarray for this channel.
            ocd.channeleqb.eqbank.nrofeq = 10;
            ocd.channeleqb.eqbank.eqs = new DSP.EQPARAMETER[10];
            for (int i = 0; i < 10; i++)
                ocd.channeleqb.eqbank.eqs[i] = globaldevicedata.channeleqarray[Channel, i].eq;

            // The line-array bank reports 5 bands. Its 10-slot array gets the first five filled
            // and the rest left at default values.
            ocd.arrayeqb.eqbank.nrofeq = 5;
            ocd.arrayeqb.eqbank.eqs = new DSP.EQPARAMETER[10];
            for (int a = 0; a < 5; a++)
                ocd.arrayeqb.eqbank.eqs[a] = globaldevicedata.linearrayeqarray[Channel, a].eq;

            ocd.channelmdly = globaldevicedata.outputdelay[Channel];
            ocd.arraymdly = globaldevicedata.linearraydelay[Channel];

            ocd.xov = globaldevicedata.xoverarray[Channel].xoverex;
            ocd.dynamics = globaldevicedata.dynamicsarray[Channel];
            ocd.firparameter = globaldevicedata.firparameter[Channel];

            ocd.level = globaldevicedata.level[Channel];
            ocd.description = description;
            ocd.configleds = globaldevicedata.configled[Channel];

            // The struct is marshalled into unmanaged memory, copied into a byte array and written
            // to a MemoryStream. That stream is stored on the clipboard under the channel format
            // that pastechannel_Click reads.
            int size = Marshal.SizeOf(ocd);
            byte[] arr = new byte[size];
            MemoryStream ms = new MemoryStream(size);

            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(ocd, ptr, true);
            Marshal.Copy(ptr, arr, 0, size);
            ms.Write(arr, 0, size);
            Clipboard.SetData("OUTPUTCHANNELDATA", ms);
            Marshal.FreeHGlobal(ptr);
        }

        private void pastespeakersetting_Click(object sender, RoutedEventArgs e)
        {
            MemoryStream ms = (MemoryStream)Clipboard.GetData("TGXSPEAKERSETTING");

            // The speaker-setting layout is read the same way as the channel layout, using the
            // marshalled size of DSP.MSPEAKERSETTING.
            DSP.MSPEAKERSETTING ss = new DSP.MSPEAKERSETTING();
            Int32 size = Marshal.SizeOf(ss);
            byte[] arr = new byte[size];
            ms.Read(arr, 0, size);

            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.Copy(arr, 0, ptr, size);
            ss = (DSP.MSPEAKERSETTING)Marshal.PtrToStructure(ptr, typeof(DSP.MSPEAKERSETTING));
            Marshal.FreeHGlobal(ptr);

            // A speaker setting carries only channel EQ, crossover, dynamics, FIR and description.
            // Delays, level and LEDs are left as they are.
            globaldevicedata.mainwindow.signalflowwindow.minichanneleq[Channel].PasteEQ(ref ss.channeleqb);
            globaldevicedata.mainwindow.signalflowwindow.minixover[Channel].PasteXOver(ref ss.xov);
            globaldevicedata.mainwindow.signalflowwindow.minidynamics[Channel].PasteDynamics(ref ss.dynamics);
            globaldevicedata.mainwindow.signalflowwindow.minifir[Channel].PasteFir(ref ss.firparameter);

            description = ss.description;
            descriptionlabel.Text = description;
            // Unlike the channel paste, this path sends the pasted description to the device
            // immediately.
            StringBuilder sb = new StringBuilder(description);
            fnPtrCommand(globaldevicedata.hdev, CMD.DESCRIPTION, Channel, 0, sb);
        }

        private void copyspeakersetting_Click(object sender, RoutedEventArgs e)
        {
            DSP.MSPEAKERSETTING ss = new DSP.MSPEAKERSETTING();

            ss.channeleqb.eqbank.nrofeq = 10;
            ss.channeleqb.eqbank.eqs = new DSP.EQPARAMETER[10];
            for (int i = 0; i < 10; i++)
                ss.channeleqb.eqbank.eqs[i] = globaldevicedata.channeleqarray[Channel, i].eq;

            ss.xov = globaldevicedata.xoverarray[Channel].xoverex;
            ss.dynamics = globaldevicedata.dynamicsarray[Channel];
            ss.firparameter = globaldevicedata.firparameter[Channel];
            // The FIR bypass flag in the copy is taken from the separate firbypass array.
            ss.firparameter.bypass = globaldevicedata.firbypass[Channel];

            ss.description = description;

            // Serialized the same way as in copychannel_Click, under the speaker-setting clipboard
            // format.
            int size = Marshal.SizeOf(ss);
            byte[] arr = new byte[size];
            MemoryStream ms = new MemoryStream(size);
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(ss, ptr, true);
            Marshal.Copy(ptr, arr, 0, size);
            ms.Write(arr, 0, size);
            Clipboard.SetData("TGXSPEAKERSETTING", ms);
            Marshal.FreeHGlobal(ptr);
        }

        #endregion

        /// <summary>
        /// Builds a numeric string from the text. Digits, '.', ',' and '-' are kept, ',' becomes
        /// '.', spaces are skipped, and any other character ends the scan. For example, "-12,5 dB"
        /// gives "-12.5", "3 4" gives "34", and "abc" gives "", which fails to parse and leaves
        /// fval at 0. Because 'e' stops the scan, the exponent flag never comes into play, and s is
        /// not modified.
        /// </summary>
        private bool GetGainFromString(ref string s, out float fval)
        {
            fval = 0.0f;

            string str = "";
            foreach (char c in s)
            {
                if ((c >= '0' && c <= '9') || c == '.' || c == ',' || c == '-')
                {
                    if (c == ',')
                        str += '.';
                    else
                        str += c;
                }
                else if (c != ' ')
                {
                    break;
                }
            }

            return float.TryParse(str, System.Globalization.NumberStyles.AllowLeadingWhite | System.Globalization.NumberStyles.AllowTrailingWhite | System.Globalization.NumberStyles.AllowLeadingSign | System.Globalization.NumberStyles.AllowDecimalPoint | System.Globalization.NumberStyles.AllowThousands | System.Globalization.NumberStyles.AllowExponent, System.Globalization.CultureInfo.InvariantCulture, out fval);
        }

        private void level_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Return parses the text and clamps it to the range -80 to 6. Unparsable text keeps
            // the previous level_. The box is then redisplayed, and level_ is sent whenever a
            // device is present, even if it did not change. This handler writes only level_, not
            // globaldevicedata.level.
            if (e.Key == Key.Return)
            {
                float val;
                string s = level.Text;

                if (GetGainFromString(ref s, out val))
                {
                    if (val < (float)-80.0f)
                        val = (float)-80.0f;
                    else
                        if (val > 6.0f)
                            val = 6.0f;

                    level_ = val;
                }

                SetLevel(level_);

                if (globaldevicedata.hdev != 0)
                    fnFloatCommand(globaldevicedata.hdev, CMD.LEVEL, Channel, 0, level_);

                e.Handled = true;
            }
            else
                if (e.Key == Key.Escape)
                {
                    // Escape reverts the text to level_ and sends it again.
                    SetLevel(level_);

                    if (globaldevicedata.hdev != 0)
                        fnFloatCommand(globaldevicedata.hdev, CMD.LEVEL, Channel, 0, level_);

                    e.Handled = true;
                }
                else
                    if (e.Key == Key.Up)
                    {
                        float val;
                        string s = level.Text;

                        if (GetGainFromString(ref s, out val))
                        {
                            // Up steps 0.1 from the value currently typed, not from level_. For
                            // example, "5.95" becomes 6.05, which is clamped to 6.0 and shown as
                            // "6.0".
                            val += 0.1f;

                            if (val > 6.0f)
                                val = 6.0f;
                            else
                                if (val < -80.0f)
                                    val = (float)-80.0f;

                            level_ = val;
                        }

                        SetLevel(level_);

                        if (globaldevicedata.hdev != 0)
                            fnFloatCommand(globaldevicedata.hdev, CMD.LEVEL, Channel, 0, level_);

                        e.Handled = true;
                    }
                    else
                        if (e.Key == Key.Down)
                        {
                            float val;
                            string s = level.Text;

                            if (GetGainFromString(ref s, out val))
                            {
                                // Down steps 0.1 with the same clamping. For example, "-80.0"
                                // becomes -80.1, which is clamped back to -80.
                                val -= 0.1f;

                                if (val < (float)-80.0f)
                                    val = (float)-80.0f;
                                else
                                    if (val > 6.0f)
                                        val = 6.0f;

                                level_ = val;
                            }

                            SetLevel(level_);

                            if (globaldevicedata.hdev != 0)
                                fnFloatCommand(globaldevicedata.hdev, CMD.LEVEL, Channel, 0, level_);

                            e.Handled = true;
                        }
        }

        private void level_LostFocus(object sender, RoutedEventArgs e)
        {
            // Leaving the box discards any uncommitted text by redisplaying level_, and the value
            // is sent again.
            SetLevel(level_);

            if (globaldevicedata.hdev != 0)
                fnFloatCommand(globaldevicedata.hdev, CMD.LEVEL, Channel, 0, level_);
        }
    }
}
