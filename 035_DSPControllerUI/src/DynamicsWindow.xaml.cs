/*
 * A WPF control that shows and edits the limiter settings of one channel of a shared DEVICE
 * record, using a DynamicControl panel and a DynamicDiagramControl. Edits from the panel, the
 * diagram or the clipboard are stored in globaldevicedata.dynamicsarray, sent through
 * DeviceInterface.DeviceMessage, and then redrawn. OnTimer polls the amplifier name and gain on
 * each call, and rereads the dynamics block only when its lParam fingerprint changes.
 * globaldevicedata must be assigned before Loaded, because several handlers use it without a null
 * check. Copy and paste move an MDYNAMICS struct through the clipboard as its raw marshalled
 * bytes.
 */
using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Runtime.InteropServices;
using DSP;
using System.Text;
using System.Windows.Resources;
using System.IO;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for DynamicsWindow.xaml
    /// </summary>
    public partial class DynamicsWindow : UserControl
    {
        /// <summary>
        /// Registers the single channel panel at index 0 and routes the diagram's callback to
        /// DiagramNotify, so that edits made in the diagram reach the device record.
        /// </summary>
        public DynamicsWindow()
        {
            InitializeComponent();
            dynamicscontrols[0] = dynamic1;
            dynamicsdiagram.DiagramNotify = new DynamicDiagramControl.DiagramNotifier(this.DiagramNotify);
        }


        /// <summary>
        /// Redraws the limiter point, the activation state and the amplifier after the diagram is
        /// resized; it does nothing until device data has been assigned.
        /// </summary>
        private void dynamicsdiagram_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (globaldevicedata == null)
            {
                return;
            }
            for (int i = 0; i < 1; i++)
            {
                dynamicsdiagram.SetLimiterPoint(i, globaldevicedata.dynamicsarray[i].limiter.threshold);
                // A thermolimiter bypass of 0 is shown as an activated limiter; any other value
                // shows it as off.
                dynamicscontrols[i].SetLimiterActivated(globaldevicedata.dynamicsarray[i].thermolimiter.bypass == 0);
                dynamicscontrols[i].SetAmplifier(globaldevicedata.amplifier[i]);
            }
        }

        /// <summary>
        /// Refreshes only when the diagram becomes visible, device data exists and layout has given
        /// the diagram a non-zero width, so points are not placed on an unmeasured diagram.
        /// </summary>
        private void dynamicsdiagram_IsVisibleChanged(object sender, System.Windows.DependencyPropertyChangedEventArgs e)
        {
            if((bool)e.NewValue)
                if(globaldevicedata != null)
                    if (dynamicsdiagram.ActualWidth > 0)
                    {
                        for (int i = 0; i < 1; i++)
                        {
                            dynamicsdiagram.SetLimiterPoint(i, globaldevicedata.dynamicsarray[i].limiter.threshold);
                            dynamicscontrols[i].SetLimiterActivated(globaldevicedata.dynamicsarray[i].thermolimiter.bypass == 0);
                            dynamicscontrols[i].SetTresh(globaldevicedata.dynamicsarray[i].limiter.threshold);
                            dynamicscontrols[i].SetAmplifier(globaldevicedata.amplifier[i]);
                        }
                    }
        }
        /// <summary>
        /// Applies the label style first, then passes the shared record to the diagram and its
        /// brand to each panel; without device data only the style is applied.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            dynamicscontrols[0].channellabel.Style = this.FindResource("GreenLabelStyle") as Style;
            if (globaldevicedata == null)
            {
                return;
            }
            dynamicsdiagram.globaldevicedata = globaldevicedata;
            
            foreach (DynamicControl d in dynamicscontrols)
            {
                d.SetBrand(globaldevicedata.brand);
            }

                        
        }

        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {

        }

        /// <summary>
        /// Each time the control becomes visible, it reloads the stored limiter into the panel and
        /// moves the diagram point to match.
        /// </summary>
        private void UserControl_IsVisibleChanged(object sender, System.Windows.DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue)
            {
                if (globaldevicedata == null)
                {
                    return;
                }
                for (int i = 0; i < 1; i++)
                {
                    dynamicscontrols[i].SetParameter(ref globaldevicedata.dynamicsarray[i].limiter);
                    dynamicsdiagram.SetLimiterPoint(i, globaldevicedata.dynamicsarray[i].limiter.threshold);
                }
            }
        }

        /// <summary>
        /// Shared device record assigned from outside; it must be set before Loaded so the diagram
        /// receives it.
        /// </summary>
        public DEVICE globaldevicedata = null;
        /// <summary>
        /// Last lParam seen by OnTimer; it starts at 0, so a first call with lParam 0 skips the
        /// dynamics reread.
        /// </summary>
        int fingerprint = 0;
		int channel =0;
        /// <summary>
        /// One panel per channel; the loops in this control only visit index 0.
        /// </summary>
        private DynamicControl[] dynamicscontrols = new DynamicControl[1];
        /// <summary>
        /// Selects channel c in the diagram and shows its two gain-reduction readings. The
        /// peak-limiter value is negated for display, so a stored 3 shows as -3, while the thermal
        /// value is shown as stored.
        /// </summary>
        public void BringLimterToForeground(int c)
        {
            dynamicsdiagram.ActiveChannel = c;
            dynamicsdiagram.templimitergainreduction.Value = (double)globaldevicedata.templimitergainreduction[c];
            dynamicsdiagram.limitergainreduction.Value = (double)-globaldevicedata.limitergainreduction[c];
        }
		/// <summary>
		/// The radio button's Tag holds the channel index; setting Channel already brings that
		/// channel forward, and channel 0 then gets dark green readouts.
		/// </summary>
		private void channel_Click(object sender, RoutedEventArgs e)
		{
			RadioButton rb = sender as RadioButton;
			int i = int.Parse(rb.Tag.ToString());
			Channel = i;
            dynamicsdiagram.limitergainreduction.Value = (double)-globaldevicedata.limitergainreduction[Channel];
			switch (Channel)
			{
				case 0:
					dynamicsdiagram.limitergainreduction.Foreground = dynamicsdiagram.templimitergainreduction.Foreground = Brushes.DarkGreen;
					break;
			}
		}




		/// <summary>
		/// Reads the peak and thermal gain reduction of the selected channel into the device
		/// record; each readout is updated only when its own read returns 1.
		/// </summary>
		public void OnLimiterGainReduction(int wParam, int lParam)
		{
			if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, DATATYPE.PEAKLIMITER, Channel, 0, ref globaldevicedata.limitergainreduction[Channel]) == 1)
			{
                dynamicsdiagram.limitergainreduction.Value = (double)-globaldevicedata.limitergainreduction[Channel];
			}

            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, DATATYPE.THERMOLIMITER, Channel, 0, ref globaldevicedata.templimitergainreduction[Channel]) == 1)
			{
                dynamicsdiagram.templimitergainreduction.Value = (double)globaldevicedata.templimitergainreduction[Channel];

			}
		}

		/// <summary>
		/// Setting Channel also refreshes the diagram and readouts, so the display follows the
		/// selection.
		/// </summary>
		public int Channel
		{
			get { return channel; }
			set
			{
				channel = value;
				BringLimterToForeground(value);
			}
		}

        /// <summary>
        /// Sets globaldevicedata.mr's request and type before each group of reads, because that
        /// shared field describes how the following reads are typed. It returns 0 on every path.
        /// </summary>
        public int OnTimer(int wParam, int lParam)
        {
            globaldevicedata.mr.request = REQUESTTYPE.READ;
            globaldevicedata.mr.type = MDATATYPE.TYPE_STRING;
            for (int i = 0; i < 1; i++)
            {
                // The buffer holds 256 characters and is pre-filled with the current amplifier
                // name; the name and the limiter point are updated only if the read returns 1.
                StringBuilder sb = new StringBuilder(256);
                sb.Append(globaldevicedata.amplifier[i]);
                if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.AMPLIFIER, i, 0, sb) == 1)
                {
                    globaldevicedata.amplifier[i] = sb.ToString();
                    dynamicscontrols[i].SetAmplifier(globaldevicedata.amplifier[i]);
                    dynamicsdiagram.SetLimiterPoint(i, globaldevicedata.dynamicsarray[i].limiter.threshold);
                }
            }
            globaldevicedata.mr.type = MDATATYPE.TYPE_FLOAT;
            for (int i = 0; i < 1; i++)
            {
                if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.AMPLIFIERGAIN, i, 0, ref globaldevicedata.amplifiergain[i]) == 1)
                {
                    dynamicscontrols[i].SetTresh(globaldevicedata.dynamicsarray[i].limiter.threshold);
                    dynamicsdiagram.SetLimiterPoint(i, globaldevicedata.dynamicsarray[i].limiter.threshold);
                }
            }
            // Amplifier reads run on every call, but the dynamics block is reread only on a new
            // lParam. For example, a stored fingerprint of 7 with lParam 7 returns here, while
            // lParam 8 stores 8 and rereads.
            if (fingerprint == lParam)
            {
                return 0;
            }
            fingerprint = lParam;
            globaldevicedata.mr.request = REQUESTTYPE.READ;
            globaldevicedata.mr.type = MDATATYPE.TYPE_INT;
            for (int i = 0; i < 1; i++)
            {
                if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, DATATYPE.MDYNAMICS, i, 0, ref globaldevicedata.dynamicsarray[i]) == 1)
                {
                    dynamicscontrols[i].SetParameter(ref globaldevicedata.dynamicsarray[i].limiter);
                    dynamicsdiagram.SetLimiterPoint(i, globaldevicedata.dynamicsarray[i].limiter.threshold);
                }
                // The thermolimiter bypass is read on its own after the block, and the activation
                // indicator is updated only if that read succeeds.
                if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.TEMPLIMITERBYPASS, i, 0, ref globaldevicedata.dynamicsarray[i].thermolimiter.bypass) == 1)
                {
                    dynamicscontrols[i].SetLimiterActivated(globaldevicedata.dynamicsarray[i].thermolimiter.bypass == 0);
                }
            }
			return 0;
        }


        /// <summary>
        /// 
        /// Command Stuff
        /// 
        /// </summary>
        /// 
        public static RoutedCommand CopyDynamicsCommand = new RoutedCommand("CopyDynamicsCommand", typeof(DynamicsWindow));
        public static RoutedCommand PasteDynamicsCommand = new RoutedCommand("PasteDynamicsCommand", typeof(DynamicsWindow));
        

        /// <summary>
        /// Copy is reported as always available.
        /// </summary>
        public void CopyDynamicsCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyDynamicsCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }


        /// <summary>
        /// Paste is enabled only when the clipboard holds data in the "MDYNAMICS" format that
        /// copydynamics_Click writes.
        /// </summary>
        public void PasteDynamicsCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = Clipboard.ContainsData("MDYNAMICS");
        }

        /// <summary>
        /// Marking the command handled stops it from routing further up the tree.
        /// </summary>
        public void PasteDynamicsCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// The menu item's Tag gives channel c. Marshal.SizeOf(MDYNAMICS) bytes are read from the
        /// clipboard stream, copied into unmanaged memory, rebuilt as the struct and freed. The
        /// result is stored, written to the device with c passed in both channel arguments, and
        /// shown.
        /// </summary>
        private void pastedynamics_Click(object sender, RoutedEventArgs e)
        {
            MenuItem mi = sender as MenuItem;
            int c = int.Parse(mi.Tag.ToString());
            MemoryStream ms = (MemoryStream)Clipboard.GetData("MDYNAMICS");
            DSP.MDYNAMICS mdyn = new DSP.MDYNAMICS();
            int size = Marshal.SizeOf(mdyn);
            byte[] arr = new byte[size];
            ms.Read(arr, 0, size);
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.Copy(arr, 0, ptr, size);
            mdyn = (DSP.MDYNAMICS)Marshal.PtrToStructure(ptr, typeof(DSP.MDYNAMICS));
            Marshal.FreeHGlobal(ptr);
            globaldevicedata.dynamicsarray[c] = mdyn;
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE,
                DATATYPE.MDYNAMICS, c, c, ref globaldevicedata.dynamicsarray[c]);
            dynamicscontrols[c].SetParameter(ref globaldevicedata.dynamicsarray[c].limiter);
            dynamicsdiagram.SetLimiterPoint(c, globaldevicedata.dynamicsarray[c].limiter.threshold);
            
        }

        /// <summary>
        /// Marshals channel c's struct into unmanaged memory, copies those bytes into a stream and
        /// puts it on the clipboard as "MDYNAMICS"; pastedynamics_Click reads back exactly this
        /// layout.
        /// </summary>
        private void copydynamics_Click(object sender, RoutedEventArgs e)
        {
            MenuItem mi = sender as MenuItem;
            int c = int.Parse(mi.Tag.ToString());
            DSP.MDYNAMICS mdyn = new DSP.MDYNAMICS();
            int size = Marshal.SizeOf(mdyn);
            mdyn = globaldevicedata.dynamicsarray[c];
            byte[] arr = new byte[size];
            MemoryStream ms = new MemoryStream(size);
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(mdyn, ptr, true);
            Marshal.Copy(ptr, arr, 0, size);
            ms.Write(arr, 0, size);
            Clipboard.SetData("MDYNAMICS", ms);
            Marshal.FreeHGlobal(ptr);
        }

        /// <summary>
        /// For FREQGAIN, the new threshold is the diagram's dspthreshold plus the panel's gain; for
        /// example, -6 plus 2 stores -4. The whole dynamics block is then written with the filter
        /// point as the extra argument, and other notification kinds are ignored.
        /// </summary>
        public int DiagramNotify(DynamicDiagramControl.NotifyInfo ni)
        {
            switch (ni.ni)
            {
                case DynamicDiagramControl.NOFIFYINFO.FREQGAIN:

                    globaldevicedata.dynamicsarray[Channel].limiter.threshold = ni.dspthreshold + dynamicscontrols[Channel].gain;
                    dynamicscontrols[Channel].SetTresh(globaldevicedata.dynamicsarray[Channel].limiter.threshold);
                    DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.MDYNAMICS,
                        Channel, ni.filterpoint, ref globaldevicedata.dynamicsarray[Channel]);
                    break;
                default:
                    break;
            }
 

            return 0;
        }

        /// <summary>
        /// The diagram's Tag gives the channel. The threshold becomes 10.5 times lim, so lim 2
        /// stores 21; only the panel is refreshed and nothing is sent to the device here.
        /// </summary>
        private void d_Parameter(object sender, RoutedEventArgs e)
        {
            DynamicDiagramParameterEventArgs dpe = e as DynamicDiagramParameterEventArgs;
            DynamicDiagramControl lc = sender as DynamicDiagramControl;
            int channel = int.Parse(lc.Tag.ToString());
            globaldevicedata.dynamicsarray[channel].limiter.threshold = 10.5f*dpe.lim;
            dynamicscontrols[channel].SetParameter(ref globaldevicedata.dynamicsarray[channel].limiter);
        }
        /// <summary>
        /// Stores the panel's limiter and writes the block. The panel is refreshed only when the
        /// write returns 1, but the diagram point is moved whether or not it succeeds.
        /// </summary>
        private void limiter_Parameter(object sender, RoutedEventArgs e)
        {
            DynamicsParameterEventArgs dpe = e as DynamicsParameterEventArgs;
            DynamicControl lc = sender as DynamicControl;
            int channel = int.Parse(lc.Tag.ToString());
            globaldevicedata.dynamicsarray[channel].limiter = dpe.limiter;
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, DATATYPE.MDYNAMICS,
                channel, 0, ref globaldevicedata.dynamicsarray[channel]) == 1)
            {
                dynamicscontrols[channel].SetParameter(ref globaldevicedata.dynamicsarray[channel].limiter);

            }
            dynamicsdiagram.SetLimiterPoint(channel, globaldevicedata.dynamicsarray[channel].limiter.threshold);
        }
        /// <summary>
        /// Stores the new amplifier name, prepares mr for a string write tagged with that channel's
        /// amplifier id, sends the name in a 256-character buffer, and redraws the limiter point.
        /// </summary>
        private void dynamic_Amplifier(object sender, RoutedEventArgs e)
        {
            DynamicsAmplifierEventArgs dpe = e as DynamicsAmplifierEventArgs;
            DynamicControl lc = sender as DynamicControl;
            int channel = int.Parse(lc.Tag.ToString());
            globaldevicedata.amplifier[channel] = dpe.amplifier;
            globaldevicedata.mr.request = REQUESTTYPE.WRITE;
            globaldevicedata.mr.type = MDATATYPE.TYPE_STRING;
            globaldevicedata.mr.idc = globaldevicedata.amplifierid[channel];
            StringBuilder sb = new StringBuilder(256);
            sb.Append(dpe.amplifier);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.AMPLIFIER, channel, 0, sb);
            dynamicsdiagram.SetLimiterPoint(channel, globaldevicedata.dynamicsarray[channel].limiter.threshold);
        }
    }
}
