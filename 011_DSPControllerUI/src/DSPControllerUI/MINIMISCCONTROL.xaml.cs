/*
 * Drives one output channel's strip in the signal flow view. It shows the channel number or
 * caption, level and description, and sends mute, LED-configuration and description edits to the
 * device through native command calls. It also copies and pastes whole channel or speaker settings
 * through the clipboard. Edits are written into the shared DEVICE object in globaldevicedata
 * before the native call, so that object must be assigned before any handler runs. SetMute clears
 * enable_events while it changes the check box, so the resulting events are not sent back to the
 * device. Copy handlers gather per-channel DEVICE state into a struct, marshal it to raw bytes and
 * put them on the clipboard; paste handlers reverse this and hand each section to the matching
 * mini control in the signal flow window.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Runtime.InteropServices;
using System.Globalization;
using DSP;
using System.IO;
using System.Text;
using System.Runtime.Serialization.Formatters.Binary;
using System.ComponentModel;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for MiniMiscControl.xaml
    /// </summary>
    public partial class MiniMiscControl : UserControl
    {
        #region(DEPENENCY PROPERTIES)
        /// <summary>
        /// Guard flag checked by the mute and LED handlers; it is false while code sets controls
        /// itself, so those changes are not sent back to the device.
        /// </summary>
        private bool enable_events = true;
        /// <summary>
        /// Shared device state; most handlers index its arrays by Channel and pass its hdev handle
        /// to the native calls.
        /// </summary>
        public DEVICE globaldevicedata;
        private int fingerprint;
        /// <summary>
        /// Last committed description text; Escape in the description box restores it, and both
        /// copy handlers store it in their clipboard structures.
        /// </summary>
        public string description = "";

        /// <summary>
        /// Native command entry points, overloaded on the payload type (routing struct, int, float
        /// or string buffer); each takes the device handle, a command code, a channel and an index.
        /// </summary>
        [DllImport("TGXDSPUI")]
        private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref MROUTING ptr);
        [DllImport("TGXDSPUI")]
        private static extern int fnIntCommand(long h, CMD cmd, int c, int idx, int v);
        [DllImport("TGXDSPUI")]
        private static extern int fnFloatCommand(long h, CMD cmd, int c, int idx, float v);
        [DllImport("TGXDSPUI")]
        private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, StringBuilder ptr);


        /// <summary>
        /// Zero-based channel index used for every DEVICE array lookup here; setting it shows the
        /// one-based number, so Channel 0 displays as 1. The label only changes when the value is
        /// set through this wrapper, because values applied by XAML or bindings call SetValue
        /// directly.
        /// </summary>
        public int Channel
        {
            get { return ((int)GetValue(ChannelProperty)); }
            set
            {
                SetValue(ChannelProperty, value);
                chnr.Content = (Channel + 1).ToString();
            }
        }
        public static readonly DependencyProperty ChannelProperty = DependencyProperty.Register("Channel", typeof(int), typeof(MiniMiscControl), new FrameworkPropertyMetadata());
        MREQUEST mr = new MREQUEST();

        /// <summary>
        /// Writes the same label as Channel, so whichever of the two is set last is shown.
        /// </summary>
        public string Caption
        {
            get { return ((string)GetValue(CaptionProperty)); }
            set
            {
                SetValue(CaptionProperty, value);
                chnr.Content = value;
            }
        }
        public static readonly DependencyProperty CaptionProperty = DependencyProperty.Register("Caption", typeof(string), typeof(MiniMiscControl), new FrameworkPropertyMetadata());

        #endregion

        public MiniMiscControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Routed commands owned by this control; their CanExecute handlers below allow paste only
        /// while the clipboard holds data under the matching format name.
        /// </summary>
        public static RoutedCommand CopyOutputChannelCommand = new RoutedCommand("CopyOutputChannelCommand", typeof(MiniMiscControl));
        public static RoutedCommand PasteOutputChannelCommand = new RoutedCommand("PasteOutputChannelCommand", typeof(MiniMiscControl));
        public static RoutedCommand CopySpeakerSettingCommand = new RoutedCommand("CopySpeakerSettingCommand", typeof(MiniMiscControl));
        public static RoutedCommand PasteSpeakerSettingCommand = new RoutedCommand("PasteSpeakerSettingCommand", typeof(MiniMiscControl));

        #region(EVENTS)
        /// <summary>
        /// Prepares the string request mr with a keyword built from the one-based channel, so
        /// Channel 2 gives Ch3.Description. It then shows Caption in the label, replacing the
        /// number written by the Channel setter.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            mr.type = MDATATYPE.TYPE_STRING;
            mr.idc = 0;
            mr.pszKeyword = "Ch" + (Channel + 1).ToString() + ".Description";
            // Allocates 64 bytes of unmanaged memory for the request's string buffer on the first
            // load and reuses it on later loads.
            if (mr.lParam == IntPtr.Zero) mr.lParam = Marshal.AllocHGlobal(64);
            chnr.Content = Caption;
        }
        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue == true)
            {
                double n = Width;
            }
        }
        /// <summary>
        /// Return or Tab commits the text: it becomes the stored description and is sent to the
        /// device as a string buffer for this channel. Escape discards the edit by restoring the
        /// stored text. Marking the key handled stops it from reaching the text box, so Tab does
        /// not move focus.
        /// </summary>
        private void description_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return || e.Key == Key.Tab)
            {
                e.Handled = true;
                description = descriptionlabel.Text;
                StringBuilder sb = new StringBuilder(description);
                fnPtrCommand(globaldevicedata.hdev, CMD.DESCRIPTION, Channel, 0, sb);
            }
            if (e.Key == Key.Escape)
            {
                e.Handled = true;
                descriptionlabel.Text = description;
            }
        }
        private void description_LostFocus(object sender, RoutedEventArgs e)
        {
        }
        /// <summary>
        /// Uses the control's Tag, not Channel, as the channel number for the import, so Tag must
        /// hold an integer or int.Parse throws. The call is skipped while hdev is 0.
        /// </summary>
        private void imp_Click(object sender, RoutedEventArgs e)
        {
            int n = int.Parse(Tag.ToString());
            if(globaldevicedata.hdev != 0) fnPtrCommand(globaldevicedata.hdev, CMD.IMPORTSPEAKERSETTING, n, 0, null);
        }
        /// <summary>
        /// Export counterpart of imp_Click, with the same Tag and handle rules.
        /// </summary>
        private void exp_Click(object sender, RoutedEventArgs e)
        {
            int n = int.Parse(Tag.ToString());
            if(globaldevicedata.hdev != 0) fnPtrCommand(globaldevicedata.hdev, CMD.EXPORTSPEAKERSETTING, n, 0, null);
        }
        /// <summary>
        /// Records the mute in the shared array and sends it to the device, unless SetMute is the
        /// one changing the box.
        /// </summary>
        private void mute_Checked(object sender, RoutedEventArgs e)
        {
            if (enable_events == true)
            {
                globaldevicedata.mute[Channel] = 1;
                fnIntCommand(globaldevicedata.hdev, CMD.MUTE, Channel, 0, globaldevicedata.mute[Channel]);
            }
        }
        private void mute_Unchecked(object sender, RoutedEventArgs e)
        {
            if (enable_events == true)
            {
                globaldevicedata.mute[Channel] = 0;
                fnIntCommand(globaldevicedata.hdev, CMD.MUTE, Channel, 0, globaldevicedata.mute[Channel]);
            }
        }

        /// <summary>
        /// Any nonzero value counts as muted. enable_events is cleared around the change, so the
        /// Checked and Unchecked handlers do not send the value back.
        /// </summary>
        public void SetMute(int val)
        {
            enable_events = false;
            if (val == 0)
                mute.IsChecked = false;
            else
                mute.IsChecked = true;
            enable_events = true;
        }
        /// <summary>
        /// Formats with one decimal and a dot separator whatever the user's culture, so 6f shows as
        /// 6.0.
        /// </summary>
        public void SetLevel(float f)
        {
            level.Content = f.ToString("F01", CultureInfo.InvariantCulture);
        }
        /// <summary>
        /// Updates the box and the stored description, so a later Escape restores this value;
        /// nothing is sent to the device.
        /// </summary>
        public void SetDescription(string s)
        {
            descriptionlabel.Text= description = s;
        }
        public void SetLeds()
        {
            enable_events = false;
            enable_events = true;
        }
        /// <summary>
        /// Handles both check and uncheck of an LED box. The box's Tag gives a bit number n, and
        /// bit n of the channel's first config byte is set or cleared before the whole byte is
        /// sent. For example, Tag 2 gives mask 0x04, and unchecking turns 0x07 into 0x03. Clearing
        /// also keeps only the low four bits of the result.
        /// </summary>
        private void hi_Checked(object sender, RoutedEventArgs e)
        {
            if (enable_events == false) return;
            int n = int.Parse((sender as CheckBox).Tag.ToString());
            byte b = (byte)(1 << n);
            if((sender as CheckBox).IsChecked == true)
                globaldevicedata.configled[Channel][0] |= b;
            else
                globaldevicedata.configled[Channel][0] &= (byte)(~b & 0x0F);

            fnIntCommand(globaldevicedata.hdev, CMD.CONFIGLEDS, Channel, 0, globaldevicedata.configled[Channel][0]);
        }
        public void EnableLedConfiguration(bool b)
        {
        }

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

        /// <summary>
        /// Paste is offered only while the clipboard holds data under the format name that
        /// copychannel_Click writes.
        /// </summary>
        public void PasteChannelCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = Clipboard.ContainsData("OUTPUTCHANNELDATA");
        }
        /// <summary>
        /// Only marks the command handled; pastechannel_Click is the method that reads the
        /// clipboard.
        /// </summary>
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

        /// <summary>
        /// Paste is offered only while the clipboard holds data under the format name that
        /// copyspeakersetting_Click writes.
        /// </summary>
        public void PasteSpeakerSettingCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = Clipboard.ContainsData("TGXSPEAKERSETTING");
        }
        public void PasteSpeakerSettingCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }


        /// <summary>
        /// Reads the bytes written by copychannel_Click, copies them into unmanaged memory and
        /// rebuilds the OUTPUTCHANNEL struct from there. Each EQ, delay, crossover, dynamics and
        /// FIR section is then handed to this channel's mini control in the signal flow window.
        /// Level, LED config and description are written straight into DEVICE and shown here.
        /// </summary>
        private void pastechannel_Click(object sender, RoutedEventArgs e)
        {
            MemoryStream ms = (MemoryStream)Clipboard.GetData("OUTPUTCHANNELDATA");
            OUTPUTCHANNEL outputchannel = new OUTPUTCHANNEL();   
            int size = Marshal.SizeOf(outputchannel);
            byte[] msbytes = new byte[size];
            ms.Read(msbytes, 0, size);
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.Copy(msbytes, 0, ptr, size);
            outputchannel = (OUTPUTCHANNEL)Marshal.PtrToStructure(ptr, typeof(OUTPUTCHANNEL));
            Marshal.FreeHGlobal(ptr);
            globaldevicedata.mainwindow.signalflowwindow.minichanneleq[Channel].PasteEQ(ref outputchannel.channeleqb);
            globaldevicedata.mainwindow.signalflowwindow.minioutputdelay[Channel].PasteDelay(ref outputchannel.channelmdly);

            globaldevicedata.mainwindow.signalflowwindow.minilinearrayeq[Channel].PasteEQ(ref outputchannel.arrayeqb);
            globaldevicedata.mainwindow.signalflowwindow.minilinearraydelay[Channel].PasteDelay(ref outputchannel.arraymdly);
            globaldevicedata.mainwindow.signalflowwindow.minixover[Channel].PasteXOver(ref outputchannel.xov);
            globaldevicedata.mainwindow.signalflowwindow.minidynamics[Channel].PasteDynamics(ref outputchannel.dynamics);
             globaldevicedata.mainwindow.signalflowwindow.minifir[Channel].PasteFir(ref outputchannel.firparameter);

            globaldevicedata.level[Channel] = outputchannel.level;  
            SetLevel(globaldevicedata.level[Channel]);
            globaldevicedata.configled[Channel] = outputchannel.configleds;
            SetLeds();
            description = outputchannel.description;
            // Runs the description through the shared StringBuilder padded to 64 characters and
            // then strips the NUL characters. Padding fills with NULs, which are removed, so "Sub"
            // comes back as "Sub"; text longer than 64 characters is cut to 64.
            globaldevicedata.sb.Length = 0;
            globaldevicedata.sb.Append(description);
            globaldevicedata.sb.Length = 64;
            description = globaldevicedata.sb.ToString().Replace("\0", "");
            descriptionlabel.Text = description;
        }

        /// <summary>
        /// Collects this channel's state from DEVICE: all ten channel EQ bands, the first five
        /// line-array EQ bands, both delays, crossover, dynamics, FIR, level, LED config and the
        /// stored description. The line-array bank gets a ten-element array with nrofeq 5, so its
        /// last five entries keep default values.
        /// </summary>
        private void copychannel_Click(object sender, RoutedEventArgs e)
        {
            OUTPUTCHANNEL outputchannel = new OUTPUTCHANNEL();
            outputchannel.channeleqb.eqbank.nrofeq = 10;
            outputchannel.channeleqb.eqbank.eqs = new EQPARAMETER[10];
            for (int i = 0; i < 10; i++) outputchannel.channeleqb.eqbank.eqs[i] = globaldevicedata.channeleqarray[Channel, i].eq;
            outputchannel.arrayeqb.eqbank.nrofeq = 5;
            outputchannel.arrayeqb.eqbank.eqs = new EQPARAMETER[10];
            for (int i = 0; i < 5; i++) outputchannel.arrayeqb.eqbank.eqs[i] = globaldevicedata.linearrayeqarray[Channel, i].eq;
            outputchannel.channelmdly = globaldevicedata.outputdelay[Channel];
            outputchannel.arraymdly = globaldevicedata.linearraydelay[Channel];
            outputchannel.xov = globaldevicedata.xoverarray[Channel].xoverex;
            outputchannel.dynamics = globaldevicedata.dynamicsarray[Channel];
            outputchannel.firparameter = globaldevicedata.firparameter[Channel];
            outputchannel.level = globaldevicedata.level[Channel];
            outputchannel.description = description;
            outputchannel.configleds = globaldevicedata.configled[Channel];
            // Marshals the struct into unmanaged memory and copies those bytes into a stream. The
            // stream goes on the clipboard under the format name that pastechannel_Click and
            // PasteChannelCommandCanExecute look for.
            int size = Marshal.SizeOf(outputchannel);
            byte[] msbytes = new byte[size];
            MemoryStream ms = new MemoryStream(size);
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(outputchannel, ptr, true);
            Marshal.Copy(ptr, msbytes, 0, size);
            Marshal.FreeHGlobal(ptr);
            ms.Write(msbytes, 0, size);
            Clipboard.SetData("OUTPUTCHANNELDATA", ms);
        }

        /// <summary>
        /// Rebuilds MSPEAKERSETTING from clipboard bytes the same way pastechannel_Click does. It
        /// carries only channel EQ, crossover, dynamics, FIR and description, so delays, level and
        /// LEDs stay as they are. Unlike the channel paste, it also sends the description to the
        /// device at once.
        /// </summary>
        private void pastespeakersetting_Click(object sender, RoutedEventArgs e)
        {
            MemoryStream ms = (MemoryStream)Clipboard.GetData("TGXSPEAKERSETTING");
            MSPEAKERSETTING speakersetting = new MSPEAKERSETTING();
            int size = Marshal.SizeOf(speakersetting);
            byte[] msbytes = new byte[size];
            ms.Read(msbytes, 0, size);
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.Copy(msbytes, 0, ptr, size);
            speakersetting = (MSPEAKERSETTING)Marshal.PtrToStructure(ptr, typeof(MSPEAKERSETTING));
            Marshal.FreeHGlobal(ptr);
            globaldevicedata.mainwindow.signalflowwindow.minichanneleq[Channel].PasteEQ(ref speakersetting.channeleqb);
            globaldevicedata.mainwindow.signalflowwindow.minixover[Channel].PasteXOver(ref speakersetting.xov);
            globaldevicedata.mainwindow.signalflowwindow.minidynamics[Channel].PasteDynamics(ref speakersetting.dynamics);
            globaldevicedata.mainwindow.signalflowwindow.minifir[Channel].PasteFir(ref speakersetting.firparameter);
            description = speakersetting.description;
            descriptionlabel.Text = description;
            StringBuilder sb = new StringBuilder(description);
            fnPtrCommand(globaldevicedata.hdev, CMD.DESCRIPTION, Channel, 0, sb);
        }

        /// <summary>
        /// Builds the speaker setting from the ten channel EQ bands, crossover, dynamics and FIR.
        /// The FIR bypass comes from the separate firbypass array and overrides the copied FIR
        /// parameters. It is then put on the clipboard in the same way as copychannel_Click.
        /// </summary>
        private void copyspeakersetting_Click(object sender, RoutedEventArgs e)
        {
            MSPEAKERSETTING speakersetting = new MSPEAKERSETTING();   
            speakersetting.channeleqb.eqbank.nrofeq = 10;
            speakersetting.channeleqb.eqbank.eqs = new EQPARAMETER[10];
            for (int i = 0; i < 10; i++) speakersetting.channeleqb.eqbank.eqs[i] = globaldevicedata.channeleqarray[Channel, i].eq;
            speakersetting.xov = globaldevicedata.xoverarray[Channel].xoverex;
            speakersetting.dynamics = globaldevicedata.dynamicsarray[Channel];
            speakersetting.firparameter = globaldevicedata.firparameter[Channel];
            speakersetting.firparameter.bypass = globaldevicedata.firbypass[Channel];
            speakersetting.description = description;
            int size = Marshal.SizeOf(speakersetting);
            byte[] msbytes = new byte[size];
            MemoryStream ms = new MemoryStream(size);
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(speakersetting, ptr, true);
            Marshal.Copy(ptr, msbytes, 0, size);
            Marshal.FreeHGlobal(ptr);
            ms.Write(msbytes, 0, size);
            Clipboard.SetData("TGXSPEAKERSETTING", ms);
        }
        #endregion EVENTS
    }
}
