/*
 * Presents and edits the limiter settings of one DSP output channel at a time, using the shared
 * DEVICE record for the values and a native library to send them to the hardware. Threshold drags
 * reported through the DiagramNotify callback and parameter events from the DynamicControl are
 * written into globaldevicedata.dynamicsarray, sent with fnPtrCommand, and mirrored into the other
 * view. Setting Channel re-targets the single control and the diagram, while load, size and
 * visibility events re-apply the stored values. Copy and paste move a whole channel record through
 * the clipboard as its raw marshaled bytes.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Runtime.InteropServices;
using System.IO;
using IRIS;


namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for DynamicsWindow.xaml
    /// </summary>
    public partial class DynamicsWindow : UserControl
    {
        /// <summary>
        /// Device state shared with the diagram, which receives it on load. It must be assigned
        /// before Channel is set or any Set method is called, because those index into it without a
        /// null check.
        /// </summary>
        public DEVICE globaldevicedata;

        int fingerprint;

        #region dll declarations
        /// <summary>
        /// Three overloads of one native entry point differ only in the struct passed by reference,
        /// so the compiler picks the one matching the block being sent. Each call passes the device
        /// handle, a command code, the channel and index 0.
        /// </summary>
        [DllImport("TGXDSPUI")]
        private static extern int fnPtrCommand(Int64 h, CMD cmd, Int32 c, Int32 idx, ref DSP.MLIMITER ptr);

        [DllImport("TGXDSPUI")]
        private static extern int fnPtrCommand(Int64 h, CMD cmd, Int32 c, Int32 idx, ref DSP.MLIMITEREQ ptr);

        [DllImport("TGXDSPUI")]
        private static extern int fnPtrCommand(Int64 h, CMD cmd, Int32 c, Int32 idx, ref DSP.MTHERMOLIMITER ptr);

        #endregion


        /// <summary>
        /// Routed commands for copying and pasting dynamics. Their handlers below only report
        /// availability and mark paste as handled; the transfer itself happens in the menu click
        /// handlers.
        /// </summary>
        public static RoutedCommand CopyDynamicsCommand = new RoutedCommand("CopyDynamicsCommand", typeof(DynamicsWindow));
        public static RoutedCommand PasteDynamicsCommand = new RoutedCommand("PasteDynamicsCommand", typeof(DynamicsWindow));

        /// <summary>
        /// Backing field for Channel. The setter also refreshes the views, so writing this field
        /// directly skips that refresh.
        /// </summary>
        private int channel;
        public System.Windows.Controls.Label[] label = new System.Windows.Controls.Label[1];
        /// <summary>
        /// Holds a single DynamicControl, so every channel is shown through index 0, and the
        /// selected channel decides which record it displays.
        /// </summary>
        private DynamicControl[] dynamicscontrols = new DynamicControl[1];

        public DynamicsWindow()
        {
            InitializeComponent();

            // Links slot 0 to the XAML element dynamic1; every dynamicscontrols[0] access below
            // depends on this.
            dynamicscontrols[0] = dynamic1;

            // Registers DiagramNotify as the diagram's callback, so threshold drags reach the
            // device record.
            dynamicsdiagram.DiagramNotify = new DynamicDiagramControl.DiagramNotifier(DiagramNotify);
        }

        private void dynamicsdiagram_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (globaldevicedata == null)
                return;
            
            // The loop visits index 0 only. It re-applies the stored threshold to the resized
            // diagram and, for the selected channel, shows the thermal limiter as active when its
            // bypass is 0.
            for(int i=0; i<1; i++)
            {
                dynamicsdiagram.SetLimiterPoint(i, globaldevicedata.dynamicsarray[i].limiter.threshold);

                if (i == Channel)
                {
                    dynamicscontrols[0].SetLimiterActivated(globaldevicedata.dynamicsarray[i].thermolimiter.bypass == 0);
                }
            }
        }

        private void dynamicsdiagram_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
                if((bool)e.NewValue)
                {
                    if (globaldevicedata != null)
                    {
                        // Point placement is skipped while the diagram has no width yet, but the
                        // label colour is still updated.
                        if(dynamicsdiagram.ActualWidth>0)
                            for (int i = 0; i < 1; i++)
                            {
                                dynamicsdiagram.SetLimiterPoint(i, globaldevicedata.dynamicsarray[i].limiter.threshold);

                                if (i == Channel)
                                {
                                    dynamicscontrols[0].SetLimiterActivated(globaldevicedata.dynamicsarray[i].thermolimiter.bypass == 0);
                                    dynamicscontrols[0].SetTresh(globaldevicedata.dynamicsarray[i].limiter.threshold);
                                    dynamicscontrols[0].SetAmplifier(globaldevicedata.amplifier[i]);
                                }
                            }
                    }
                    
                    UpdateLabelColor();
                }
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {

            // Applied before the null check, so the label has a style even when no device data is
            // attached.
            dynamicscontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle");

            if (globaldevicedata == null)
                return;
             dynamicsdiagram.globaldevicedata = globaldevicedata;

            foreach (DynamicControl dyn in dynamicscontrols)
                if(dyn != null)
                    dyn.SetBrand(globaldevicedata.brand);

            // Thermal limiter state is applied first, then the limiter. Both calls send the same
            // record to the control.
            for (int i = 0; i < 1; i++)
            {
                SetThermoLimiter(i);
                SetDynamics(i);
            }
        }

        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
                if((bool)e.NewValue)
                {
                    if (globaldevicedata == null)
                        return;

                    for (int i = 0; i < 1; i++)
                    {
                        if (i == Channel)
                            dynamicscontrols[0].SetParameter(ref globaldevicedata.dynamicsarray[i]);
                        dynamicsdiagram.SetLimiterPoint(i, globaldevicedata.dynamicsarray[i].limiter.threshold);

                    }
                }
        }

        private void UpdateLabelColor()
        {
            // Channel 0 and any value outside 1 to 7 fall through to default and get green. For
            // example, Channel 3 gives yellow.
            switch (Channel)
            {
                default:
                    dynamicscontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle");
                    break;
                case 1:
                    dynamicscontrols[0].channellabel.Style = (Style)FindResource("OrangeLabelStyle");
                    break;
                case 2:
                    dynamicscontrols[0].channellabel.Style = (Style)FindResource("RedLabelStyle");
                    break;
                case 3:
                    dynamicscontrols[0].channellabel.Style = (Style)FindResource("YellowLabelStyle");
                    break;
                case 4:
                    dynamicscontrols[0].channellabel.Style = (Style)FindResource("LightBlueLabelStyle");
                    break;
                case 5:
                    dynamicscontrols[0].channellabel.Style = (Style)FindResource("MagentaLabelStyle");
                    break;
                case 6:
                    dynamicscontrols[0].channellabel.Style = (Style)FindResource("WhiteLabelStyle");
                    break;
                case 7:
                    dynamicscontrols[0].channellabel.Style = (Style)FindResource("GrayLabelStyle");
                    break;
            }
        }

        /// <summary>
        /// Called by the Channel setter after the field is written, so channel and c hold the same
        /// value here. The Tag set on the control is what limiter_Parameter parses back as the
        /// channel index.
        /// </summary>
        public void BringLimterToForeground(int c)
        {
            dynamicsdiagram.ActiveChannel = c;
            SetDynamics(c);

            // The caption comes from the TGX label list when tgx is true, otherwise from the IPX
            // list, upper-cased.
            dynamicscontrols[0].Caption = globaldevicedata.tgx == true ? globaldevicedata.tgxchannellabel[channel].ToUpper() : globaldevicedata.ipxchannellabel[channel].ToUpper();
            dynamicscontrols[0].Tag = c;

            SetDynamics(c);

            UpdateLabelColor();
        }

        public void setNrOfChannels()
        {
        }

        private void channel_Click(object sender, RoutedEventArgs e)
        {
            // RadioButton Tags must hold the channel number as text, because int.Parse throws
            // otherwise.
            int c = int.Parse((sender as RadioButton).Tag.ToString());

            Channel = c;

            // Runs after the Channel setter has refreshed the control, so the meters read from the
            // newly selected channel.
            SetRealTimeData();
        }

        /// <summary>
        /// Only the selected channel's record goes to the control, but the diagram point is set for
        /// any channel c.
        /// </summary>
        public void SetDynamics(int c)
        {
            if(c==Channel)
                dynamicscontrols[0].SetParameter(ref globaldevicedata.dynamicsarray[c]);
            dynamicsdiagram.SetLimiterPoint(c, globaldevicedata.dynamicsarray[c].limiter.threshold);
        }

        /// <summary>
        /// Works like SetDynamics, and also shows the thermal limiter as active when bypass is 0.
        /// </summary>
        public void SetThermoLimiter(int c)
        {
            if (c == Channel)
            {
                dynamicscontrols[0].SetParameter(ref globaldevicedata.dynamicsarray[c]);
                dynamicscontrols[0].SetLimiterActivated(globaldevicedata.dynamicsarray[c].thermolimiter.bypass == 0);
            }
            dynamicsdiagram.SetLimiterPoint(c, globaldevicedata.dynamicsarray[c].limiter.threshold);
        }

        /// <summary>
        /// Copies the selected channel's peak and thermal limiter gain reduction readings into the
        /// diagram's indicators, and shows the stored amp gain.
        /// </summary>
        public void SetRealTimeData()
        {
            dynamicsdiagram.limitergainreduction.Value = (double)globaldevicedata.supermeter_reading.output[Channel].gainred_peaklim;
            dynamicsdiagram.templimitergainreduction.Value = (double)globaldevicedata.supermeter_reading.output[Channel].gainred_thermolim;
            dynamicscontrols[0].setAmplifierGain(globaldevicedata.devicesetting.amp_gain[channel]);
        }

        /// <summary>
        /// Stores the gain in the device settings and echoes it to the control; nothing is sent to
        /// the device here.
        /// </summary>
        public void SetAmpGain(float value)
        {
            globaldevicedata.devicesetting.amp_gain[channel] = value;
            dynamicscontrols[0].setAmplifierGain(globaldevicedata.devicesetting.amp_gain[channel]);
        }

        /// <summary>
        /// Only FREQGAIN notifications are acted on: the dragged threshold is stored, shown in the
        /// control and sent as a LIMITER command. The method always returns 0.
        /// </summary>
        public int DiagramNotify(DynamicDiagramControl.NotifyInfo ni)
        {
            DynamicDiagramControl.NOFIFYINFO cm = ni.ni;

            if(cm == DynamicDiagramControl.NOFIFYINFO.FREQGAIN)
            {
                globaldevicedata.dynamicsarray[Channel].limiter.threshold = ni.threshold;

                dynamicscontrols[0].SetTresh(globaldevicedata.dynamicsarray[Channel].limiter.threshold);

                fnPtrCommand(globaldevicedata.hdev, CMD.LIMITER, Channel, 0, ref globaldevicedata.dynamicsarray[Channel].limiter);
            }

            return 0;
        }

        private void d_Parameter(object sender, RoutedEventArgs e)
        {
            DynamicDiagramParameterEventArgs targs = e as DynamicDiagramParameterEventArgs;
            DynamicDiagramControl diag = sender as DynamicDiagramControl;

            // The diagram's Tag supplies the channel index.
            int index = int.Parse((diag).Tag.ToString());

            // The diagram's lim value is scaled by 10.5, so lim 2 gives a threshold of 21. This
            // handler updates the control but sends nothing to the device.
            globaldevicedata.dynamicsarray[index].limiter.threshold = 10.5f * targs.lim;

            if(index == Channel)
                dynamicscontrols[0].SetParameter(ref globaldevicedata.dynamicsarray[index]);
        }

        private void limiter_Parameter(object sender, RoutedEventArgs e)
        {
            DynamicsParameterEventArgs targs = e as DynamicsParameterEventArgs;
            DynamicControl dynam = sender as DynamicControl;

            int index = int.Parse((dynam).Tag.ToString());

            // Only limiter and limitereq are taken from the event; the stored thermolimiter is
            // left as it is.
            globaldevicedata.dynamicsarray[index].limiter = targs.dynmaics.limiter;
            globaldevicedata.dynamicsarray[index].limitereq = targs.dynmaics.limitereq;

            // Both blocks are sent, then the diagram point follows the new threshold.
            fnPtrCommand(globaldevicedata.hdev, CMD.LIMITER, index, 0, ref globaldevicedata.dynamicsarray[index].limiter);
            fnPtrCommand(globaldevicedata.hdev, CMD.SIDECHAIN_LIMITER, index, 0, ref globaldevicedata.dynamicsarray[index].limitereq);

            dynamicsdiagram.SetLimiterPoint(index, globaldevicedata.dynamicsarray[index].limiter.threshold);
        }

        private void dynamic_Amplifier(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Setting this re-targets the control and the diagram through BringLimterToForeground.
        /// </summary>
        public int Channel
        {
            get
            {
                return channel;
            }
            set
            {
                channel = value;
                BringLimterToForeground(value);
            }
        }

        public void CopyDynamicsCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = (true);
        }

        public void CopyDynamicsCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {

        }

        public void PasteDynamicsCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Paste is enabled only while the clipboard holds data in the custom MDYNAMICS format,
            // which copydynamics_Click writes.
            e.CanExecute = System.Windows.Clipboard.ContainsData("MDYNAMICS");
        }

        public void PasteDynamicsCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        private void pastedynamics_Click(object sender, RoutedEventArgs e)
        {
            MenuItem m = sender as MenuItem;

            // The menu item's Tag names the target channel.
            int c = int.Parse(m.Tag.ToString());

            // Expects the MemoryStream placed by copydynamics_Click; exactly
            // Marshal.SizeOf(MDYNAMICS) bytes are read back.
            System.IO.MemoryStream stream = (System.IO.MemoryStream)System.Windows.Clipboard.GetData("MDYNAMICS");
			
			DSP.MDYNAMICS dyn = new DSP.MDYNAMICS();
            int size = Marshal.SizeOf(dyn);
            byte[] byarray = new byte[size];
        
            stream.Read(byarray, 0, size);

            // The bytes pass through unmanaged memory so Marshal can rebuild the struct from its
            // native layout; the buffer is freed right after.
            IntPtr ptr2 = Marshal.AllocHGlobal(size);

            Marshal.Copy(byarray, 0, ptr2, size);

            dyn = (DSP.MDYNAMICS)Marshal.PtrToStructure(ptr2, typeof(DSP.MDYNAMICS));

            Marshal.FreeHGlobal(ptr2);

            // This replaces the whole channel record, including limitereq.
            globaldevicedata.dynamicsarray[c] = dyn;

            // Limiter, its sidechain EQ, then speaker protection. All sends use the pasted values
            // now stored in dynamicsarray[c].
            fnPtrCommand(globaldevicedata.hdev, CMD.LIMITER, c, 0, ref globaldevicedata.dynamicsarray[c].limiter);
            fnPtrCommand(globaldevicedata.hdev, CMD.SIDECHAIN_LIMITER, c, 0, ref globaldevicedata.dynamicsarray[c].limitereq);
            fnPtrCommand(globaldevicedata.hdev, CMD.SPEAKERPROTECTION, c, 0, ref globaldevicedata.dynamicsarray[c].thermolimiter);

            // The visible control is refreshed only when the pasted channel is the selected one;
            // the diagram point is updated in every case.
            if(c==Channel)
                dynamicscontrols[0].SetParameter(ref globaldevicedata.dynamicsarray[c]);

            dynamicsdiagram.SetLimiterPoint(c, globaldevicedata.dynamicsarray[c].limiter.threshold);
        }

        private void copydynamics_Click(object sender, RoutedEventArgs e)
        {
			MenuItem m = sender as MenuItem;

            int c = int.Parse(m.Tag.ToString());

            // The record is marshaled to unmanaged memory, copied into a byte array and written to
            // a stream. This puts its native layout on the clipboard, with the same size that
            // pastedynamics_Click reads.
            DSP.MDYNAMICS dyn = new DSP.MDYNAMICS();
            int size = Marshal.SizeOf(dyn);
            dyn = globaldevicedata.dynamicsarray[c];
            byte[] byarray = new byte[size];
            System.IO.MemoryStream stream = new System.IO.MemoryStream(size);
            IntPtr ptr2 = Marshal.AllocHGlobal(size);

            Marshal.StructureToPtr(dyn, ptr2, true);
            Marshal.Copy(ptr2, byarray, 0, size);
            Marshal.FreeHGlobal(ptr2);

            stream.Write(byarray, 0, size);

            System.Windows.Clipboard.SetData("MDYNAMICS", stream);
        }
    }
}
