/*
 * Keeps six per-channel limiter controls and one shared diagram in step with the device record in
 * globaldevicedata, talking to the device through DeviceInterface.DeviceMessage. Edits arrive from
 * the diagram through the DiagramNotify delegate and from the channel controls through routed
 * events. They are stored in dynamicsarray or the amplifier strings, written to the device, and
 * then shown again in the views. OnTimer and OnLimiterGainReduction poll the device, reusing the
 * shared request block globaldevicedata.mr and its lParam buffer for each value. Channel picks
 * which channel the diagram edits and whose gain-reduction meters it shows. A channel's dynamics
 * can be copied to and pasted from the clipboard as raw structure bytes under the "MDYNAMICS"
 * format name.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Runtime.InteropServices;
using DSP;

namespace DSPControllerUI
{
    public partial class DynamicsWindow : UserControl
    {
        static public RoutedCommand CopyDynamicsCommand = new RoutedCommand("CopyDynamicsCommand", typeof(DynamicsWindow));
        static public RoutedCommand PasteDynamicsCommand = new RoutedCommand("PasteDynamicsCommand", typeof(DynamicsWindow));

        /// <summary>
        /// Device state shared with the rest of the program. It must be assigned before Loaded
        /// fires, because Loaded hands it to the diagram. Only the size, visibility and Loaded
        /// handlers check it for null; the polling, edit and clipboard handlers use it directly.
        /// </summary>
        public DEVICE globaldevicedata = null;
        /// <summary>
        /// Last lParam seen by OnTimer; the full dynamics and bypass reread runs only when a new
        /// value arrives.
        /// </summary>
        private int fingerprint = 0;
        /// <summary>
        /// Backing field for Channel: the 0..5 index that diagram edits and gain-reduction polling
        /// apply to; starts at channel 0.
        /// </summary>
        private int channel = 0;

        /// <summary>
        /// Output selector buttons; index n belongs to channel n.
        /// </summary>
        public RadioButton[] outp = new RadioButton[6];

        public DynamicsWindow()
        {
            InitializeComponent();
            // Gathers the XAML-named controls into arrays so loops over n = 0..5 can address
            // channel n by index; every handler relies on this index-to-channel mapping.
            outp[0] = out1; outp[1] = out2; outp[2] = out3;
            outp[3] = out4; outp[4] = out5; outp[5] = out6;
            dynamicscontrols[0] = dynamic1; dynamicscontrols[1] = dynamic2;
            dynamicscontrols[2] = dynamic3;
            dynamicscontrols[3] = dynamic4; dynamicscontrols[4] = dynamic5;
            dynamicscontrols[5] = dynamic6;

            // Threshold drags in the diagram come back through DiagramNotify, which applies them
            // to the selected channel.
            dynamicsdiagram.DiagramNotify = (DynamicDiagramControl.DiagramNotifier)DiagramNotify;
        }

        /// <summary>
        /// After a resize, re-sends every channel's threshold to the diagram and refreshes each
        /// control's thermal-limiter state and amplifier name; a bypass value of 0 shows the
        /// limiter as activated.
        /// </summary>
        private void dynamicsdiagram_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (globaldevicedata == null)
                return;

            for (int n = 0; n < 6; n++)
            {
                dynamicsdiagram.SetLimiterPoint(n, globaldevicedata.dynamicsarray[n].limiter.threshold);
                dynamicscontrols[n].SetLimiterActivated((globaldevicedata.dynamicsarray[n].thermolimiter.bypass) == 0 ? true : false);
                dynamicscontrols[n].SetAmplifier(globaldevicedata.amplifier[n]);
            }

        }

        private void dynamicsdiagram_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Runs only once the diagram is shown and laid out with a nonzero width; unlike the
            // resize handler, it also refreshes each control's threshold text through SetTresh.
            if ((bool)e.NewValue && globaldevicedata != null && dynamicsdiagram.ActualWidth > 0.0)
            {
                for (int n = 0; n < 6; n++)
                {
                    dynamicsdiagram.SetLimiterPoint(n, globaldevicedata.dynamicsarray[n].limiter.threshold);
                    dynamicscontrols[n].SetLimiterActivated((globaldevicedata.dynamicsarray[n].thermolimiter.bypass) == 0 ? true : false);
                    dynamicscontrols[n].SetTresh(globaldevicedata.dynamicsarray[n].limiter.threshold);
                    dynamicscontrols[n].SetAmplifier(globaldevicedata.amplifier[n]);
                }
            }
        }

        /// <summary>
        /// One limiter control per channel, filled in the constructor before any handler can run.
        /// </summary>
        private DynamicControl[] dynamicscontrols = new DynamicControl[6];

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Styles are set before the null check, so the channel colours appear even without
            // device data; the colour order matches the meter colours in channel_Click.
            dynamicscontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle");
            dynamicscontrols[1].channellabel.Style = (Style)FindResource("OrangeLabelStyle");
            dynamicscontrols[2].channellabel.Style = (Style)FindResource("RedLabelStyle");
            dynamicscontrols[3].channellabel.Style = (Style)FindResource("YellowLabelStyle");
            dynamicscontrols[4].channellabel.Style = (Style)FindResource("LightBlueLabelStyle");
            dynamicscontrols[5].channellabel.Style = (Style)FindResource("MagentaLabelStyle");

            if (globaldevicedata == null)
                return;

            // The diagram gets the same device object, so both views read and change one shared
            // state.
            dynamicsdiagram.globaldevicedata = globaldevicedata;
            for (int n = 0; n < 6; n++)
            {
                dynamicscontrols[n].SetBrand(globaldevicedata.brand);
                dynamicscontrols[n].SetAmplifier(globaldevicedata.amplifier[n]);
            }
        }

        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {

            // On becoming visible, reloads every control's full limiter settings from
            // dynamicsarray, which OnTimer or a paste can change while the view is hidden.
            if ((bool)e.NewValue)
            {
                if (globaldevicedata == null)
                    return;

                for (int n = 0; n < 6; n++)
                {
                    dynamicscontrols[n].SetParameter(ref globaldevicedata.dynamicsarray[n].limiter);
                    dynamicsdiagram.SetLimiterPoint(n, globaldevicedata.dynamicsarray[n].limiter.threshold);
                }
            }

        }

        /// <summary>
        /// Makes channel c active in the diagram and shows its two gain-reduction meters. The
        /// limiter reduction is negated for display, so a stored 6 appears as -6, while the thermal
        /// value is shown as stored. This needs globaldevicedata to be set.
        /// </summary>
        public void BringLimterToForeground(int c)
        {
            dynamicsdiagram.ActiveChannel = c;
            dynamicsdiagram.templimitergainreduction.Value = (double)globaldevicedata.templimitergainreduction[c];
            dynamicsdiagram.limitergainreduction.Value = (double)(-globaldevicedata.limitergainreduction[c]);
        }

        private void channel_Click(object sender, RoutedEventArgs e)
        {
            // The button's Tag holds the channel index as text; int.Parse throws if it is not a
            // number.
            int c = int.Parse((sender as RadioButton).Tag.ToString());

            Channel = c; // set it then bring it to top

            dynamicsdiagram.limitergainreduction.Value = (double)(-globaldevicedata.limitergainreduction[Channel]);

            // Meter colours follow the label colours set in UserControl_Loaded; for example
            // channel 2 is red. A value outside 0..5 keeps the previous colour.
            switch (Channel)
            {
                case 0: dynamicsdiagram.limitergainreduction.Foreground = dynamicsdiagram.templimitergainreduction.Foreground = Brushes.DarkGreen; break;
                case 1: dynamicsdiagram.limitergainreduction.Foreground = dynamicsdiagram.templimitergainreduction.Foreground = Brushes.Orange; break;
                case 2: dynamicsdiagram.limitergainreduction.Foreground = dynamicsdiagram.templimitergainreduction.Foreground = Brushes.Red; break;
                case 3: dynamicsdiagram.limitergainreduction.Foreground = dynamicsdiagram.templimitergainreduction.Foreground = Brushes.Yellow; break;
                case 4: dynamicsdiagram.limitergainreduction.Foreground = dynamicsdiagram.templimitergainreduction.Foreground = Brushes.LightBlue; break;
                case 5: dynamicsdiagram.limitergainreduction.Foreground = dynamicsdiagram.templimitergainreduction.Foreground = Brushes.Magenta; break;
            };

        }

        /// <summary>
        /// Polls only the selected channel. Each query writes the cached value into mr.lParam and
        /// sends a FUNCTION/MASTEREQ request with that value's id. Only when the call returns 1 is
        /// the buffer read back as the new value and shown on its meter.
        /// </summary>
        public void OnLimiterGainReduction(int wParam, int lParam)
        {
            globaldevicedata.mr.request = REQUESTTYPE.READ;
            globaldevicedata.mr.type = MDATATYPE.TYPE_INT;

            globaldevicedata.mr.idc = globaldevicedata.limitergainreductionid[Channel];
            // Seeds the shared buffer with the last known value before the device overwrites it.
            System.Runtime.InteropServices.Marshal.WriteInt32(globaldevicedata.mr.lParam, globaldevicedata.limitergainreduction[Channel]);

            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, Channel, 0, ref globaldevicedata.mr) == 1)
            {
                globaldevicedata.limitergainreduction[Channel] = System.Runtime.InteropServices.Marshal.ReadInt32(globaldevicedata.mr.lParam);
                dynamicsdiagram.limitergainreduction.Value = (double)(-globaldevicedata.limitergainreduction[Channel]);
            }

            // The same mr block is reused; the READ request and integer type set above still
            // apply.
            globaldevicedata.mr.idc = globaldevicedata.templimitergainreductionid[Channel];
            System.Runtime.InteropServices.Marshal.WriteInt32(globaldevicedata.mr.lParam, globaldevicedata.templimitergainreduction[Channel]);

            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, Channel, 0, ref globaldevicedata.mr) == 1)
            {
                globaldevicedata.templimitergainreduction[Channel] = System.Runtime.InteropServices.Marshal.ReadInt32(globaldevicedata.mr.lParam);
                dynamicsdiagram.templimitergainreduction.Value = (double)globaldevicedata.templimitergainreduction[Channel];
            }
        }

        /// <summary>
        /// Polls in three stages. Every tick reads each channel's amplifier name as a string and
        /// its amplifier gain as a float. A full read of the dynamics structures and thermal bypass
        /// flags runs only when lParam differs from fingerprint. It returns 0 on every path.
        /// </summary>
        public int OnTimer(int wParam, int lParam)
        {
            globaldevicedata.mr.request = REQUESTTYPE.READ;
            globaldevicedata.mr.type = MDATATYPE.TYPE_STRING;

            for (int n = 0; n < 6; n++)
            {
                globaldevicedata.mr.idc = globaldevicedata.amplifierid[n];
                // The trailing "\0" is copied into the buffer so that PtrToStringAnsi can find the
                // end of the string when it reads the reply back.
                string str = globaldevicedata.amplifier[n] + "\0";
                Marshal.Copy(DEVICE.enc.GetBytes(str), 0, globaldevicedata.mr.lParam, str.Length);

                if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, n, 0, ref globaldevicedata.mr) == 1)
                {
                    globaldevicedata.amplifier[n] = Marshal.PtrToStringAnsi(globaldevicedata.mr.lParam);
                    dynamicscontrols[n].SetAmplifier(globaldevicedata.amplifier[n]);
                }
            }

            // si carries the float gain through the int-only WriteInt32/ReadInt32 calls: the value
            // is set through fval and moved through ival, and the reply goes back the other way.
            SingleInt32Union si = new SingleInt32Union();
            globaldevicedata.mr.type = MDATATYPE.TYPE_FLOAT;

            for (int n = 0; n < 6; n++)
            {
                globaldevicedata.mr.idc = globaldevicedata.amplifiergainID[n];
                si.fval = globaldevicedata.amplifiergain[n];
                System.Runtime.InteropServices.Marshal.WriteInt32(globaldevicedata.mr.lParam, si.ival);

                if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, n, 0, ref globaldevicedata.mr) == 1)
                {
                    si.ival = System.Runtime.InteropServices.Marshal.ReadInt32(globaldevicedata.mr.lParam);
                    globaldevicedata.amplifiergain[n] = si.fval;
                    // A gain reply refreshes both the threshold text and the diagram point, even
                    // though the stored threshold itself is not changed here.
                    dynamicscontrols[n].SetTresh(globaldevicedata.dynamicsarray[n].limiter.threshold);
                    dynamicsdiagram.SetLimiterPoint(n, globaldevicedata.dynamicsarray[n].limiter.threshold);
                }
            }

            //check if noting changed
            if (fingerprint == lParam)
                return 0;

            // The fingerprint is stored before the reads, so a failed read is not retried until
            // lParam changes again.
            fingerprint = lParam;

            globaldevicedata.mr.request = REQUESTTYPE.READ;
            globaldevicedata.mr.type = MDATATYPE.TYPE_INT;

            for (int n = 0; n < 6; n++)
            {
                // Reads the channel's whole dynamics structure straight into its array slot. Only
                // when the call returns 1 are the control and diagram point refreshed from it.
                if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, DATATYPE.MDYNAMICS, n, 0, ref globaldevicedata.dynamicsarray[n]) == 1)
                {
                    dynamicscontrols[n].SetParameter(ref globaldevicedata.dynamicsarray[n].limiter);
                    dynamicsdiagram.SetLimiterPoint(n, globaldevicedata.dynamicsarray[n].limiter.threshold);
                }

                // Reads the thermal limiter's bypass flag into its field; 0 means the limiter is
                // active.
                if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.TEMPLIMITERBYPASS, n, 0, ref globaldevicedata.dynamicsarray[n].thermolimiter.bypass) == 1)
                {
                    dynamicscontrols[n].SetLimiterActivated((globaldevicedata.dynamicsarray[n].thermolimiter.bypass) == 0 ? true : false);
                }
            }

            return 0;
        }



        /// <summary>
        /// Only FREQGAIN notifications are handled; every other kind is ignored and 0 is returned.
        /// The new threshold is the diagram's dspthreshold plus the selected control's gain, so -12
        /// plus a gain of 3 stores -9. That value is shown, then the whole structure is written
        /// with ni.filterpoint as the fifth argument.
        /// </summary>
        public int DiagramNotify(DynamicDiagramControl.NotifyInfo ni)
        {

            if (ni.ni == DynamicDiagramControl.NOFIFYINFO.FREQGAIN)
            {
                globaldevicedata.dynamicsarray[Channel].limiter.threshold = ni.dspthreshold + dynamicscontrols[Channel].gain;
                dynamicscontrols[Channel].SetTresh(globaldevicedata.dynamicsarray[Channel].limiter.threshold);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.MDYNAMICS, Channel, ni.filterpoint, ref globaldevicedata.dynamicsarray[Channel]);
            }

            return 0;
        }


        /// <summary>
        /// Sets the tagged channel's threshold to 10.5 times d.lim, so a lim of 2 gives 21. Only
        /// the channel control is refreshed here; nothing is sent to the device in this handler.
        /// </summary>
        private void d_Parameter(object sender, RoutedEventArgs e)
        {
            DynamicDiagramParameterEventArgs d = e as DynamicDiagramParameterEventArgs;
            DynamicDiagramControl l = sender as DynamicDiagramControl;
            int ch = int.Parse(l.Tag.ToString());
            globaldevicedata.dynamicsarray[ch].limiter.threshold = 10.5f * d.lim;
            dynamicscontrols[ch].SetParameter(ref globaldevicedata.dynamicsarray[ch].limiter);
        }


        /// <summary>
        /// Stores the edited limiter settings and writes the channel's whole dynamics structure to
        /// the device. The control is refreshed from the stored values only if the write returns 1.
        /// The diagram point is updated either way.
        /// </summary>
        private void limiter_Parameter(object sender, RoutedEventArgs e)
        {
            DynamicsParameterEventArgs l = e as DynamicsParameterEventArgs;
            DynamicControl d = sender as DynamicControl;

            int ch = int.Parse(d.Tag.ToString());
            globaldevicedata.dynamicsarray[ch].limiter = l.limiter;
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.MDYNAMICS, ch, 0, ref globaldevicedata.dynamicsarray[ch]) == 1)
            {
                dynamicscontrols[ch].SetParameter(ref globaldevicedata.dynamicsarray[ch].limiter);
            }
            dynamicsdiagram.SetLimiterPoint(ch, globaldevicedata.dynamicsarray[ch].limiter.threshold);
        }

        /// <summary>
        /// The new amplifier name is stored locally before the device write, and the write's result
        /// is not checked. It is sent through the shared mr buffer as a "\0"-terminated string, as
        /// in OnTimer, but with a WRITE request.
        /// </summary>
        private void dynamic_Amplifier(object sender, RoutedEventArgs e)
        {
            DynamicsAmplifierEventArgs d = e as DynamicsAmplifierEventArgs;
            DynamicControl l = sender as DynamicControl;

            int ch = int.Parse(l.Tag.ToString());
            globaldevicedata.amplifier[ch] = d.amplifier;

            globaldevicedata.mr.request = REQUESTTYPE.WRITE;
            globaldevicedata.mr.type = MDATATYPE.TYPE_STRING;

            globaldevicedata.mr.idc = globaldevicedata.amplifierid[ch];
            string str = globaldevicedata.amplifier[ch] + "\0";
            Marshal.Copy(DEVICE.enc.GetBytes(str), 0, globaldevicedata.mr.lParam, str.Length);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, ch, 0, ref globaldevicedata.mr);
            dynamicsdiagram.SetLimiterPoint(ch, globaldevicedata.dynamicsarray[ch].limiter.threshold);
        }

        /// <summary>
        /// Setting Channel also moves the diagram's meters to that channel, so it needs
        /// globaldevicedata to be set.
        /// </summary>
        public int Channel
        {
            get { return channel; }
            set { channel = value; BringLimterToForeground(value); }
        }

        public void CopyDynamicsCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
            return;
        }

        public void CopyDynamicsCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }
        public void PasteDynamicsCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Paste is offered only while the clipboard holds data in the "MDYNAMICS" format,
            // which copydynamics_Click writes.
            e.CanExecute = Clipboard.ContainsData("MDYNAMICS");
        }

        public void PasteDynamicsCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// Reads Marshal.SizeOf(MDYNAMICS) bytes from the clipboard stream. They are turned back
        /// into the structure through a temporary unmanaged buffer, which is freed straight away.
        /// The result replaces the tagged channel's settings, is written to the device with ch as
        /// both index arguments, and both views are refreshed.
        /// </summary>
        private void pastedynamics_Click(object sender, RoutedEventArgs e)
        {
            MenuItem m = sender as MenuItem;
            int ch = int.Parse(m.Tag.ToString());

            MemoryStream ms = (MemoryStream)Clipboard.GetData("MDYNAMICS");
            MDYNAMICS d = new MDYNAMICS();
            int dsize = Marshal.SizeOf(d);
            Byte[] b = new Byte[dsize];
            ms.Read(b, 0, dsize);
            IntPtr i = Marshal.AllocHGlobal(dsize);
            Marshal.Copy(b, 0, i, dsize);
            d = (MDYNAMICS)Marshal.PtrToStructure(i, typeof(MDYNAMICS));
            Marshal.FreeHGlobal(i);
            globaldevicedata.dynamicsarray[ch] = d;
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.MDYNAMICS, ch, ch, ref globaldevicedata.dynamicsarray[ch]);
            dynamicscontrols[ch].SetParameter(ref globaldevicedata.dynamicsarray[ch].limiter);
            dynamicsdiagram.SetLimiterPoint(ch, globaldevicedata.dynamicsarray[ch].limiter.threshold);
        }

        /// <summary>
        /// Copies the tagged channel's dynamics to the clipboard as raw bytes: StructureToPtr lays
        /// the structure out in unmanaged memory, and the bytes are copied into a MemoryStream
        /// under "MDYNAMICS". The byte layout must match what pastedynamics_Click rebuilds with
        /// PtrToStructure.
        /// </summary>
        private void copydynamics_Click(object sender, RoutedEventArgs e)
        {
            MenuItem m = sender as MenuItem;
            int ch = int.Parse(m.Tag.ToString());

            MDYNAMICS d = new MDYNAMICS();
            int dsize = Marshal.SizeOf(d);
            d = globaldevicedata.dynamicsarray[ch];
            Byte[] b = new Byte[dsize];
            MemoryStream ms = new MemoryStream(dsize);
            IntPtr i = Marshal.AllocHGlobal(dsize);
            Marshal.StructureToPtr(d, i, true);
            Marshal.Copy(i, b, 0, dsize);
            ms.Write(b, 0, dsize);
            Clipboard.SetData("MDYNAMICS", ms);
            Marshal.FreeHGlobal(i);
        }

    }
}
