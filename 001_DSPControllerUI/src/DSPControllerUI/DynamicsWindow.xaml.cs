/*
 * Shows and edits the limiter settings of a DSP device for one channel. It keeps three things in
 * step: the DEVICE data in globaldevicedata, a DynamicControl panel and a DynamicDiagramControl
 * diagram. Edits can come from the panel (limiter_Parameter), from the diagram callback
 * (DiagramNotify) or from a clipboard paste. Each edit writes into
 * globaldevicedata.dynamicsarray[c], is sent to native code through fnPtrCommand, and refreshes
 * the other view. Visibility and size handlers re-apply the stored values to the views and return
 * early while globaldevicedata is null. Copy and paste move an MDYNAMICS struct through the
 * clipboard as raw marshalled bytes under the "MDYNAMICS" format name.
 */
using System.Windows;
using System.Windows.Controls;
using System.Runtime.InteropServices;
using System;
using System.IO;

using DSP;
using System.Windows.Input;

namespace DSPControllerUI
{
    public partial class DynamicsWindow : UserControl
    {

        /// <summary>
        /// Routed commands owned by this control. Their CanExecute handlers below allow Copy at any
        /// time and allow Paste only when the clipboard holds "MDYNAMICS" data.
        /// </summary>
        public static RoutedCommand CopyDynamicsCommand = new RoutedCommand("CopyDynamicsCommand", typeof(DynamicsWindow));
        public static RoutedCommand PasteDynamicsCommand = new RoutedCommand("PasteDynamicsCommand", typeof(DynamicsWindow));

        /// <summary>
        /// Overloads of one native entry point, chosen by the struct type passed by ref. Each call
        /// passes the device handle, a command code, the channel and index 0. No call site in this
        /// class reads the return value.
        /// </summary>
        [DllImport("RCM28DSPUI")] static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref MLIMITER ptr);
        [DllImport("RCM28DSPUI")] static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref MLIMITEREQ ptr);


        /// <summary>
        /// Both arrays have length one and every loop runs i &lt; 1, so channel indexes taken from
        /// Tag values must be 0 to stay in range.
        /// </summary>
        public RadioButton[] outp = new RadioButton[1];
        private DynamicControl[] dynamicscontrols = new DynamicControl[1];

        

        [DllImport("RCM28DSPUI")]
        static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref MTHERMOLIMITER ptr);

        /// <summary>
        /// Device state shared by all handlers. It is null until assigned, and the handlers that
        /// skip that check assume it is set.
        /// </summary>
        public DEVICE globaldevicedata;

        /// <summary>
        /// Maps the XAML elements into the arrays so the handlers can index them by channel, then
        /// registers DiagramNotify as the diagram's callback.
        /// </summary>
        public DynamicsWindow()
        {
            this.InitializeComponent();
            outp[0] = out1;
            dynamicscontrols[0] = dynamic1;
            dynamicsdiagram.DiagramNotify = new DynamicDiagramControl.DiagramNotifier(DiagramNotify);
        }

        /// <summary>
        /// Re-places the limiter point after a resize and refreshes the activated indicator. A
        /// thermolimiter bypass of 0 counts as activated.
        /// </summary>
        private void dynamicsdiagram_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (globaldevicedata == null)
            {
                return;
            }
            for (int i = 0; i < 1; i++)
            {
                this.dynamicsdiagram.SetLimiterPoint(i, globaldevicedata.dynamicsarray[i].limiter.threshold);
                this.dynamicscontrols[i].SetLimiterActivated(globaldevicedata.dynamicsarray[i].thermolimiter.bypass == 0);
            }

        }

        private void dynamicsdiagram_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue)
            {
                if (this.globaldevicedata == null )
                {
                    return;
                }
                // A diagram that has not been laid out yet has zero width, so points are placed
                // only once it has a real size.
                if (this.dynamicsdiagram.ActualWidth == 0)
                {
                    return;
                }
                for (int i = 0; i < 1; i++)
                {
                    this.dynamicsdiagram.SetLimiterPoint(i, globaldevicedata.dynamicsarray[i].limiter.threshold);
                    this.dynamicscontrols[i].SetLimiterActivated(globaldevicedata.dynamicsarray[i].thermolimiter.bypass == 0);
                    this.dynamicscontrols[i].SetTresh(globaldevicedata.dynamicsarray[i].limiter.threshold);
                    this.dynamicscontrols[i].SetAmplifier(globaldevicedata.amplifier[i]);
                }
            }
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue)
            {
                if (this.globaldevicedata == null)
                {
                    return;
                }
                for (int i = 0; i < 1; i++)
                {
                    // The panel receives the channel's whole MDYNAMICS entry by ref, and the
                    // diagram then receives the threshold from that same entry.
                    this.dynamicscontrols[i].SetParameter(ref globaldevicedata.dynamicsarray[i]);
                    this.dynamicsdiagram.SetLimiterPoint(i, globaldevicedata.dynamicsarray[i].limiter.threshold);
                }
            }
        }

        public void BringLimterToForeground(int c)
        {
            this.dynamicsdiagram.ActiveChannel = c;
        }

        /// <summary>
        /// Setting the channel also brings that channel's limiter to the front in the diagram
        /// through ActiveChannel.
        /// </summary>
        public int Channel
        {
            get { return this.channel; }
            set
            {
                this.channel = value;
                this.BringLimterToForeground(value);
            }
        }


        private void channel_Click(object sender, RoutedEventArgs e)
        {
            // The radio button's Tag holds the channel number as text. int.Parse throws if the Tag
            // is not a number.
            int c = Int32.Parse((sender as RadioButton).Tag.ToString());
            this.Channel = c;
            this.SetRealTimeData();
        }

        public void SetDynamics(int c)
        {
            this.dynamicscontrols[c].SetParameter(ref this.globaldevicedata.dynamicsarray[c]);
            this.dynamicsdiagram.SetLimiterPoint(c, globaldevicedata.dynamicsarray[c].limiter.threshold);
        }

        public void SetThermoLimiter(int c)
        {
            this.dynamicscontrols[c].SetParameter(ref this.globaldevicedata.dynamicsarray[c]);
            this.dynamicscontrols[c].SetLimiterActivated(globaldevicedata.dynamicsarray[c].thermolimiter.bypass == 0);
            this.dynamicsdiagram.SetLimiterPoint(c, globaldevicedata.dynamicsarray[c].limiter.threshold);
        }




   

        /// <summary>
        /// Copies the peak-limiter and thermal-limiter gain reduction for the current Channel into
        /// the diagram's two displays. It also feeds the input-0 sensitivity reading and the device
        /// type to the panel. The branch for a second panel does not run, because the array has
        /// length one.
        /// </summary>
        public void SetRealTimeData()
        {
            this.dynamicsdiagram.limitergainreduction.Value = (double)globaldevicedata.supermeter_reading.output[this.Channel].gainred_peaklim;
            this.dynamicsdiagram.templimitergainreduction.Value = (double)globaldevicedata.supermeter_reading.output[this.Channel].gainred_thermolim;
            this.dynamicscontrols[0].setAmplifierGain(this.globaldevicedata.supermeter_reading.input[0].sens_audioin_dummy8[0], this.globaldevicedata.configuration.devicetype);            
            if (this.dynamicscontrols.Length > 1)
            {
                this.dynamicscontrols[1].setAmplifierGain(this.globaldevicedata.supermeter_reading.input[1].sens_audioin_dummy8[0], this.globaldevicedata.configuration.devicetype);            
            }

        }



        private int fingerprint;

        private int channel;

        

        /// <summary>
        /// Acts only on FREQGAIN notifications and returns 0 in every case. The new threshold is
        /// the diagram's dspthreshold plus the panel's gain: a dspthreshold of -6 and a gain of 2
        /// give -4. That value is stored, shown on the panel and sent with CMD.LIMITER.
        /// </summary>
        public int DiagramNotify(DynamicDiagramControl.NotifyInfo ni)
        {
            DynamicDiagramControl.NOFIFYINFO nif = ni.ni;

            if (nif == DynamicDiagramControl.NOFIFYINFO.FREQGAIN)
            {
                int c = this.Channel;
                this.globaldevicedata.dynamicsarray[c].limiter.threshold = ni.dspthreshold + this.dynamicscontrols[c].gain;
                this.dynamicscontrols[c].SetTresh(this.globaldevicedata.dynamicsarray[c].limiter.threshold);
                fnPtrCommand(this.globaldevicedata.hdev, CMD.LIMITER, c, 0, ref globaldevicedata.dynamicsarray[c].limiter);
            }

            return 0;
        }


        /// <summary>
        /// Scales the diagram's lim value by 10.5 into the threshold, so lim 2 gives 21. It updates
        /// the panel only and sends nothing to the device.
        /// </summary>
        private void d_Parameter(object sender, RoutedEventArgs e)
        {
            DynamicDiagramParameterEventArgs args = e as DynamicDiagramParameterEventArgs;
            DynamicDiagramControl dd = sender as DynamicDiagramControl;

            int c = Int32.Parse(dd.Tag.ToString());

            globaldevicedata.dynamicsarray[c].limiter.threshold = 10.5f * args.lim;
            dynamicscontrols[c].SetParameter(ref globaldevicedata.dynamicsarray[c]);

        }

        /// <summary>
        /// Takes the limiter and its sidechain EQ from the panel event, leaves the thermolimiter
        /// untouched, sends both blocks, and then moves the diagram point to the new threshold.
        /// </summary>
        private  void limiter_Parameter(object sender, RoutedEventArgs e)
        {
            DynamicsParameterEventArgs args = e as DynamicsParameterEventArgs;
            DynamicControl d = sender as DynamicControl;

            int c = Int32.Parse(d.Tag.ToString());

            globaldevicedata.dynamicsarray[c].limiter = args.dynmaics.limiter;
            globaldevicedata.dynamicsarray[c].limitereq = args.dynmaics.limitereq;
            fnPtrCommand(globaldevicedata.hdev, CMD.LIMITER, c, 0, ref (globaldevicedata.dynamicsarray[c].limiter));
            fnPtrCommand(globaldevicedata.hdev, CMD.SIDECHAIN_LIMITER, c, 0, ref (globaldevicedata.dynamicsarray[c].limitereq));
            dynamicsdiagram.SetLimiterPoint(c, globaldevicedata.dynamicsarray[c].limiter.threshold);
        }




        private void dynamic_Amplifier(object sender, RoutedEventArgs e)
        {
        }

        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {

        }

        /// <summary>
        /// The label style is applied before the null check, so it takes effect even when no device
        /// data is present.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            dynamicscontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle");

            if (this.globaldevicedata == null)
            {
                return;
            }

            dynamicsdiagram.globaldevicedata = this.globaldevicedata;
            for (int i = 0; i < 1; i++)
            {

                dynamicscontrols[i].SetBrand(globaldevicedata.brand);
            }

            // SetThermoLimiter and SetDynamics both push the stored parameters to the panel and
            // the diagram. SetThermoLimiter also updates the activated indicator.
            for (int i = 0; i < 1; i++)
            {
                this.SetThermoLimiter(i);
                this.SetDynamics(i);
            }

        }

        public void CopyDynamicsCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyDynamicsCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }


        public void PasteDynamicsCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Paste is offered only while the clipboard holds data under the same format name that
            // copydynamics_Click writes.
            e.CanExecute = Clipboard.ContainsData("MDYNAMICS");
        }

        /// <summary>
        /// This only marks the command as handled; the paste itself happens in pastedynamics_Click.
        /// </summary>
        public void PasteDynamicsCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }




        /// <summary>
        /// Restores a channel from the clipboard bytes. Exactly the marshalled size of MDYNAMICS is
        /// read, and if the stream holds fewer bytes the rest of the zero-filled buffer stays zero.
        /// The bytes are copied to unmanaged memory and converted back into the struct.
        /// </summary>
        private void pastedynamics_Click(object sender, RoutedEventArgs e)
        {
            MenuItem o = sender as MenuItem;

            int c = int.Parse(o.Tag.ToString());

            MemoryStream s = (MemoryStream)Clipboard.GetData("MDYNAMICS");

            MDYNAMICS d = new MDYNAMICS();

            int buffersize = Marshal.SizeOf(d);

            byte[] readBuffer = new byte[buffersize];

            s.Read(readBuffer, 0, buffersize);
            IntPtr Na_BufferIntPtr = Marshal.AllocHGlobal(buffersize);
            Marshal.Copy(readBuffer, 0, Na_BufferIntPtr, buffersize);

            d = (MDYNAMICS)(Marshal.PtrToStructure(
                Na_BufferIntPtr, typeof(MDYNAMICS)));

            // PtrToStructure has already produced the managed struct, so the unmanaged buffer can
            // be released here.
            Marshal.FreeHGlobal(Na_BufferIntPtr);




            // A ref local makes the assignment below write into the array element itself rather
            // than into a copy.
            ref MDYNAMICS target = ref this.globaldevicedata.dynamicsarray[c];
            // The whole channel entry is overwritten in place.
            target = d;

            fnPtrCommand(this.globaldevicedata.hdev, CMD.LIMITER, c, 0, ref globaldevicedata.dynamicsarray[c].limiter);
            fnPtrCommand(this.globaldevicedata.hdev, CMD.SIDECHAIN_LIMITER, c, 0, ref globaldevicedata.dynamicsarray[c].limitereq);

            // The limiter, its sidechain EQ and the speaker-protection block are pushed to the
            // device.
            fnPtrCommand(this.globaldevicedata.hdev, CMD.SPEAKERPROTECTION, c, 0, ref globaldevicedata.dynamicsarray[c].thermolimiter);

            // The panel and diagram are refreshed only after the device commands, from the same
            // stored entry.
            this.dynamicscontrols[c].SetParameter(ref globaldevicedata.dynamicsarray[c]);

            this.dynamicsdiagram.SetLimiterPoint(c, this.globaldevicedata.dynamicsarray[c].limiter.threshold);
            
        }



        /// <summary>
        /// Serialises a channel's MDYNAMICS to the clipboard. The struct is marshalled into
        /// unmanaged memory, copied into a byte array of its marshalled size, and written into a
        /// MemoryStream. This is the same layout that pastedynamics_Click reads back.
        /// </summary>
        private void copydynamics_Click(object sender, RoutedEventArgs e)
        {
            MenuItem o = sender as MenuItem;

            int c = int.Parse(o.Tag.ToString());

            MDYNAMICS d = new MDYNAMICS();

            int buffersize = Marshal.SizeOf(d);

            // The freshly created struct served only to measure the size, and it is replaced here
            // by the channel's stored entry.
            d = this.globaldevicedata.dynamicsarray[c];

            byte[] smallBuffer = new byte[buffersize];

            MemoryStream ms1 = new MemoryStream(buffersize);

            IntPtr pSmallBuffer = Marshal.AllocHGlobal(buffersize);

            Marshal.StructureToPtr(d, pSmallBuffer, true);

            // Now copy object from native heap to managed heap
            Marshal.Copy(pSmallBuffer, smallBuffer, 0, buffersize);

            ms1.Write(smallBuffer, 0, buffersize);

            Clipboard.SetData("MDYNAMICS", ms1);

            // The byte copy is already in the stream, so the unmanaged buffer is freed after the
            // clipboard call.
            Marshal.FreeHGlobal(pSmallBuffer); 


        }

    }

}
