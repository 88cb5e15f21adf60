/*
 * Shows and edits one output channel of a DSP device: mute, output level, a text description and
 * four LED configuration bits. It also imports and exports speaker settings and copies or pastes
 * the whole channel through the clipboard. The values live in the shared globaldevicedata arrays,
 * indexed by Channel. Handlers change that entry, write it with DeviceInterface.DeviceMessage and
 * refresh the control only when the call returns 1. OnTimer either repaints from the cached arrays
 * or, for a new fingerprint, reads them back from the device. The enable_events flag keeps check
 * box changes made by code from being written back.
 */
namespace DSPControllerUI {
	using System;
	using System.Windows;
	using System.Windows.Controls;
	using System.Windows.Input;
	using System.Windows.Media.Animation;
	using System.Runtime.InteropServices;
	using System.Text;
	using System.Timers;
	using System.IO;
    using DSP;

    public partial class MiniMiscControl : UserControl {

        /// <summary>
        /// Channel is the zero-based output channel index used for every array lookup and device
        /// message in this control.
        /// </summary>
        public static readonly DependencyProperty ChannelProperty =
            DependencyProperty.Register("Channel", typeof(int), typeof(MiniMiscControl), new FrameworkPropertyMetadata());

        public static RoutedCommand CopyOutputChannelCommand = new RoutedCommand("CopyOutputChannelCommand", typeof(MiniMiscControl));
        public static RoutedCommand PasteOutputChannelCommand = new RoutedCommand("PasteOutputChannelCommand", typeof(MiniMiscControl));

        /// <summary>
        /// Both imports take the device handle and a channel number read from the control's Tag;
        /// the click handlers ignore their int results.
        /// </summary>
        [DllImport("DeviceLibrary")]
        private static extern int LoadSpeakersettings(Int64 h, int chan);

        [DllImport("DeviceLibrary", EntryPoint = "ExportSpeakersetting")]
        private static extern int SaveSpeakersettings(Int64 h, int chan);


        public DEVICE globaldevicedata;
        /// <summary>
        /// Last nonzero lParam passed to OnTimer; when the same value arrives again, the device is
        /// not read.
        /// </summary>
        private int fingerprint;

        /// <summary>
        /// Cleared while code sets check boxes, so the Checked and Unchecked handlers do not treat
        /// the change as a user edit and write it to the device.
        /// </summary>
        private bool enable_events = true;

        /// <summary>
        /// Last description shown after a device read or write; Escape restores the text box to it.
        /// </summary>
        public string description = "";

        /// <summary>
        /// Request reused for every description write; its 64-byte unmanaged buffer is allocated on
        /// load.
        /// </summary>
        MREQUEST mr = new MREQUEST();

        public MiniMiscControl() {
			this.InitializeComponent();
		}

		private void UserControl_Loaded(object sender, RoutedEventArgs e) {
            mr.type = MDATATYPE.TYPE_STRING;
            mr.idc = 0;
            // Channel 0 gives the keyword "Ch1.Description".
            mr.pszKeyword = "Ch" + (Channel + 1).ToString() + ".Description";
            // The check stops a repeated Loaded event from allocating a second buffer.
            if (mr.lParam == IntPtr.Zero)
                mr.lParam = Marshal.AllocHGlobal(64);

        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e) {
            // Only on becoming visible with a nonzero Width; lParam 0 repaints from cached data
            // without reading the device.
            if ((bool)e.NewValue && Width != 0) {
                OnTimer(0, 0);
            }
        }

        private void description_PreviewKeyDown(object sender, KeyEventArgs e) {
            // Return or Tab commits the text, and marking the event handled keeps the key from
            // also acting on the text box.
            if (e.Key == Key.Return || e.Key == Key.Tab) {
                e.Handled = true;

                mr.request = REQUESTTYPE.WRITE;
                // The appended null terminates the string for the native side. Text longer than 64
                // encoded bytes is cut to 64 bytes with the last one zeroed, so 70 bytes become 63
                // bytes of text plus the terminator.
                string s = descriptionlabel.Text + "\0";
                byte[] bytes = DEVICE.enc.GetBytes(s);
                if (bytes.Length > 64) bytes[63] = 0;
                Marshal.Copy(bytes, 0, mr.lParam, Math.Min(bytes.Length, 64));


                // On success the buffer is read back, so the label shows the string the device
                // left there rather than what was typed.
                if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref mr) == 1) {
                    String data = Marshal.PtrToStringAnsi(mr.lParam);
                    description = data;
                    descriptionlabel.Text = data;
                }
            }
            else if (e.Key == Key.Escape) {
                e.Handled = true;
                descriptionlabel.Text = description;
            }
        }

        private void description_LostFocus(object sender, RoutedEventArgs e) {
        }

        private void imp_Click(object sender, RoutedEventArgs e) {
            // The channel comes from Tag, not from Channel; int.Parse throws if Tag is null or not
            // a number.
            int chan = int.Parse(this.Tag.ToString());
            LoadSpeakersettings(globaldevicedata.hdev, chan);
        }

        private void exp_Click(object sender, RoutedEventArgs e) {
            int chan = int.Parse(this.Tag.ToString());
            SaveSpeakersettings(globaldevicedata.hdev, chan);
        }


        private void mute_Checked(object sender, RoutedEventArgs e) {
            if (enable_events) {
                // The cached value is set first and passed by reference, and SetMute then
                // re-applies whatever value it holds after the call, with events off.
                globaldevicedata.mute[Channel] = 1;
                if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.MUTE, Channel, 0, ref globaldevicedata.mute[Channel]) == 1) {
                    SetMute(Convert.ToBoolean(globaldevicedata.mute[Channel]));
                }
            }
        }

        private void mute_Unchecked(object sender, RoutedEventArgs e) {
            if (enable_events) {
                globaldevicedata.mute[Channel] = 0;
                if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.MUTE, Channel, 0, ref globaldevicedata.mute[Channel]) == 1) {
                    SetMute(Convert.ToBoolean(globaldevicedata.mute[Channel]));
                }
            }

        }

        public int Channel {
            get { return (int)GetValue(ChannelProperty); }
            set { SetValue(ChannelProperty, value); }
        }

        /// <summary>
        /// Sets the check box without running the write in mute_Checked or mute_Unchecked.
        /// </summary>
        void SetMute(bool b) {
            enable_events = false;
            mute.IsChecked = b;
            enable_events = true;
        }

        public void SetLevel(float f) {
            // One decimal with invariant culture, so -6 shows as "-6.0" whatever the system
            // locale.
            level.Content = f.ToString("F01", System.Globalization.CultureInfo.InvariantCulture);
        }

        public void SetLeds() {
            enable_events = false;
            // Bit 8 drives sub, 4 lo, 2 mid and 1 hi; a value of 5 checks lo and hi.
            sub.IsChecked = ((globaldevicedata.configled[Channel] & 8) == 0) ? false : true;
            lo.IsChecked = ((globaldevicedata.configled[Channel] & 4) == 0) ? false : true;
            mid.IsChecked = ((globaldevicedata.configled[Channel] & 2) == 0) ? false : true;
            hi.IsChecked = ((globaldevicedata.configled[Channel] & 1) == 0) ? false : true;
            enable_events = true;
        }

        /// <summary>
        /// An lParam of 0 is a repaint that uses only cached values. Any other value is a
        /// fingerprint, and the four device reads run only when it differs from the previous one.
        /// </summary>
        public int OnTimer(int wParam, int lParam) {

            if (globaldevicedata == null) return 0;

            if (lParam == 0) {
                SetMute(Convert.ToBoolean(globaldevicedata.mute[Channel]));
        		SetLevel(globaldevicedata.level[Channel]);
                descriptionlabel.Text = description;
                SetLeds();
                return 0;
            }

            if (fingerprint == lParam) return 0;
            fingerprint = lParam;

            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.MUTE, Channel, 0, ref globaldevicedata.mute[Channel]) == 1) {
                SetMute(Convert.ToBoolean(globaldevicedata.mute[Channel]));
            }

            // Clearing and then setting Length to 64 pads the description with null characters,
            // giving the native read a 64-character buffer.
            globaldevicedata.sb.Length = 0;
            globaldevicedata.sb.Append(description);
            globaldevicedata.sb.Length = 64;
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.DESCRIPTION, Channel, 0, globaldevicedata.sb) == 1) {
                description = globaldevicedata.sb.ToString();
                descriptionlabel.Text = description;
            }

            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.LEVEL, Channel, 0, ref globaldevicedata.level[Channel]) == 1) {
                SetLevel(globaldevicedata.level[Channel]);
            }

            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.CONFIGLEDS, Channel, 0, ref globaldevicedata.configled[Channel]) == 1) {
                SetLeds();
            }
            return 0;
        }

        /// <summary>
        /// Shared by all four LED check boxes: the Tag holds the bit position, so Tag 2 gives mask
        /// 4, the lo bit.
        /// </summary>
        private void hi_Checked(object sender, RoutedEventArgs e) {

            if (!enable_events) return;

            int led = int.Parse((sender as CheckBox).Tag.ToString());
            int data = 1 << led;
            if ((sender as CheckBox).IsChecked == true) {
                globaldevicedata.configled[Channel] |= data;
            }
            else {
                // Clearing also masks the value to its low four bits: with 0x1F, clearing bit 0
                // leaves 0x0E.
                globaldevicedata.configled[Channel] &= (~data & 0x0f);
            }

            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.CONFIGLEDS, Channel, 0, ref globaldevicedata.configled[Channel]) == 1) {
                SetLeds();
            }
        }

		public void EnableLedConfiguration(bool b) {
			hi.IsEnabled = mid.IsEnabled = lo.IsEnabled = sub.IsEnabled = b;
		}

        public void CopyChannelCommandPreviewCanExecute(object sender, CanExecuteRoutedEventArgs e) {
        }

        public void CopyChannelCommandCanExecute(object sender, CanExecuteRoutedEventArgs e) {
            e.CanExecute = true;
        }

        public void CopyChannelCommandPreviewExecuted(object sender, ExecutedRoutedEventArgs e) {
        }

        public void CopyChannelCommandExecuted(object sender, ExecutedRoutedEventArgs e) {
        }

        /// <summary>
        /// Paste is offered only while the clipboard holds data under the format name that
        /// copychannel_Click writes.
        /// </summary>
        public void PasteChannelCommandCanExecute(object sender, CanExecuteRoutedEventArgs e) {
            e.CanExecute = Clipboard.ContainsData("OUTPUTCHANNELDATA");
        }

        public void PasteChannelCommandExecuted(object sender, ExecutedRoutedEventArgs e) {
            e.Handled = true;
        }

        /// <summary>
        /// Reverses copychannel_Click: reads the struct's marshaled size from the clipboard stream,
        /// copies it through a temporary unmanaged buffer and unmarshals it into an OUTPUTCHANNEL.
        /// </summary>
        private void pastechannel_Click(object sender, RoutedEventArgs e) {

            MemoryStream m = (MemoryStream)Clipboard.GetData("OUTPUTCHANNELDATA");

            OUTPUTCHANNEL oc = new OUTPUTCHANNEL();

            int structsize = Marshal.SizeOf(oc);
            byte[] rawdatas = new byte[structsize];

            m.Read(rawdatas, 0, structsize);

            IntPtr i = Marshal.AllocHGlobal(structsize);

            Marshal.Copy(rawdatas, 0, i, structsize);

            oc = (OUTPUTCHANNEL)Marshal.PtrToStructure(i, typeof(OUTPUTCHANNEL));

            Marshal.FreeHGlobal(i);

            // Each section is handed to the control for this Channel in the signal flow window
            // that shows that part of the chain.
            globaldevicedata.mainwindow.signalflowwindow.minichanneleq[Channel].PasteEQ(ref oc.channeleqb);
            globaldevicedata.mainwindow.signalflowwindow.minichanneldelay[Channel].PasteDelay(ref oc.channelmdly);
            globaldevicedata.mainwindow.signalflowwindow.minilinearrayeq[Channel].PasteEQ(ref oc.arrayeqb);
            globaldevicedata.mainwindow.signalflowwindow.minilinearraydelay[Channel].PasteDelay(ref oc.arraymdly);
            globaldevicedata.mainwindow.signalflowwindow.minixover[Channel].PasteXOver(ref oc.xov);
            globaldevicedata.mainwindow.signalflowwindow.minidynamics[Channel].PasteDynamics(ref oc.dynamics);
            globaldevicedata.mainwindow.signalflowwindow.minifir[Channel].PasteFir(ref oc.firparameter);

            // Level, LEDs and description are written here, and each refreshes the display only
            // when the device returns 1.
            globaldevicedata.level[Channel] = oc.level;
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.LEVEL, Channel, 0, ref globaldevicedata.level[Channel]) == 1) {
                SetLevel(globaldevicedata.level[Channel]);
            }

            globaldevicedata.configled[Channel] = oc.configleds;
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.CONFIGLEDS, Channel, 0, ref globaldevicedata.configled[Channel]) == 1) {
                SetLeds();
            }

            description = oc.description;
            // Same 64-character null padding as in OnTimer before the description is sent.
            globaldevicedata.sb.Length = 0;
            globaldevicedata.sb.Append(description);
            globaldevicedata.sb.Length = 64;
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.DESCRIPTION, Channel, 0, globaldevicedata.sb) == 1) {
                description = globaldevicedata.sb.ToString();
                descriptionlabel.Text = description;
            }

        }


        /// <summary>
        /// Fills an OUTPUTCHANNEL from the cached arrays for this Channel, marshals it to bytes and
        /// puts them on the clipboard as a MemoryStream under a custom format name.
        /// </summary>
        private void copychannel_Click(object sender, RoutedEventArgs e) {

            OUTPUTCHANNEL oc = new OUTPUTCHANNEL();

            oc.channeleqb.nrofeq = 6;
            // The array has 10 slots, but only the first 6 are filled and nrofeq records 6; the
            // line-array EQ below does the same with 5.
            oc.channeleqb.eqs = new EQPARAMETER[10];
            for (int j = 0; j < 6; j++) {
                oc.channeleqb.eqs[j] = globaldevicedata.channeleqarray[Channel, j].eq;
            }

            oc.arrayeqb.nrofeq = 5;
            oc.arrayeqb.eqs = new EQPARAMETER[10];
            for (int j = 0; j < 5; j++) {
                oc.arrayeqb.eqs[j] = globaldevicedata.linearrayeqarray[Channel, j].eq;
            }


            oc.channelmdly = globaldevicedata.channeldelay[Channel];
            oc.arraymdly = globaldevicedata.linearraydelay[Channel];

            oc.xov = globaldevicedata.xoverarray[Channel].xoverex;

            oc.dynamics = globaldevicedata.dynamicsarray[Channel];

            oc.firparameter = globaldevicedata.firparameter[Channel];

            oc.level = globaldevicedata.level[Channel];

            oc.description = description;

            oc.configleds = globaldevicedata.configled[Channel];

            // The size follows the marshaling layout, and the paste side reads back the same
            // number of bytes.
            int structsize = Marshal.SizeOf(oc);
            byte[] rawdatas = new byte[structsize];

            MemoryStream m = new MemoryStream(structsize);

            IntPtr i = Marshal.AllocHGlobal(structsize);

            // fDeleteOld is false because the buffer was just allocated and holds no earlier
            // structure.
            Marshal.StructureToPtr(oc, i, false);
            Marshal.Copy(i, rawdatas, 0, structsize);
            m.Write(rawdatas, 0, structsize);

            Clipboard.SetData("OUTPUTCHANNELDATA", m);

            Marshal.FreeHGlobal(i);

        }
	}
}
