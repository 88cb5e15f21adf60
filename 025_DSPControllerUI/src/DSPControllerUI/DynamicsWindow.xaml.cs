/*
 * Shows and edits the dynamics settings (peak limiter, limiter sidechain EQ and thermal limiter)
 * of two output channels held in the shared DEVICE record globaldevicedata. Values flow from that
 * record into two DynamicControl panels and one diagram. Edits made in either one are written back
 * into the record and sent to the device through the native fnPtrCommand overloads, using the
 * handle hdev. The selected Channel decides which limiter the diagram edits and whose
 * gain-reduction meters it shows. Copy and paste move a whole MDYNAMICS record as raw marshalled
 * bytes on the clipboard under the "MDYNAMICS" format.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Runtime.InteropServices;


namespace DSPControllerUI
{
public partial class DynamicsWindow : UserControl
{
    public static RoutedCommand CopyDynamicsCommand = new RoutedCommand("CopyDynamicsCommand", typeof(DynamicsWindow));
    public static RoutedCommand PasteDynamicsCommand = new RoutedCommand("PasteDynamicsCommand", typeof(DynamicsWindow));
    /// <summary>
    /// Most handlers below dereference this without a null check; only the load, resize and
    /// visibility handlers return early when it is unset.
    /// </summary>
    public DEVICE globaldevicedata;
    private int fingerprint;
    private int channel;
    /// <summary>
    /// Both arrays are indexed by channel, 0 or 1, and are filled in the constructor from the named
    /// markup elements.
    /// </summary>
    public RadioButton[] outp = new RadioButton[2];
    private DynamicControl[] dynamicscontrols = new DynamicControl[2];

    /// <summary>
    /// Three overloads of one native entry point, picked by the struct type passed by ref; every
    /// call here passes the device handle, a command code, the channel and index 0.
    /// </summary>
    [DllImport("RCM28RemoteAmpsUI")] private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref DSP.MLIMITER ptr);
    [DllImport("RCM28RemoteAmpsUI")] private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref DSP.MLIMITEREQ ptr);
    [DllImport("RCM28RemoteAmpsUI")] private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref DSP.MTHERMOLIMITER ptr);

    public DynamicsWindow()
    {
        // Must run before the arrays are filled, because out1, dynamic1 and the others exist only
        // after the markup is loaded.
        InitializeComponent();
        outp[0] = out1;
        outp[1] = out2;
        dynamicscontrols[0] = dynamic1;
        dynamicscontrols[1] = dynamic2;
        // Routes diagram notifications, such as a dragged threshold, to DiagramNotify.
        dynamicsdiagram.DiagramNotify = DiagramNotify;
    }

    private void dynamicsdiagram_SizeChanged(object sender, SizeChangedEventArgs e)
    {
        if (globaldevicedata == null) {
            return;
        }
        // Places both limiter points again after a resize and refreshes each panel's activated
        // state from the thermal limiter's bypass flag.
        for (int c = 0; c < 2; c++) {
            dynamicsdiagram.SetLimiterPoint(c, globaldevicedata.dynamicsarray[c].limiter.threshold);
            dynamicscontrols[c].SetLimiterActivated(globaldevicedata.dynamicsarray[c].thermolimiter.bypass == 0);
        }
    }

    private void dynamicsdiagram_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
    {
        if ((bool)e.NewValue) {
            // Refreshes only when the diagram has been laid out (non-zero width), so the points
            // are placed against a real size.
            if (globaldevicedata != null && dynamicsdiagram.ActualWidth > 0) {
                for (int i = 0; i < 2; i++) {
                    dynamicsdiagram.SetLimiterPoint(i, globaldevicedata.dynamicsarray[i].limiter.threshold);
                    dynamicscontrols[i].SetLimiterActivated(globaldevicedata.dynamicsarray[i].thermolimiter.bypass == 0);
                    dynamicscontrols[i].SetTresh(globaldevicedata.dynamicsarray[i].limiter.threshold);
                    dynamicscontrols[i].SetAmplifier(globaldevicedata.amplifier[i]);
                }
            }
        }
    }

    private void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
        // Styles are set before the null check, so the channel colours apply even when no device
        // data is attached.
        dynamicscontrols[0].channellabel.Style = (Style)this.FindResource("GreenLabelStyle");
        dynamicscontrols[1].channellabel.Style = (Style)this.FindResource("OrangeLabelStyle");

        if (globaldevicedata == null) {
            return;
        }
        // The diagram gets the device record before either channel is set up, then each panel gets
        // the brand, then both channels are filled.
        dynamicsdiagram.globaldevicedata = globaldevicedata;
        foreach (DynamicControl dc in dynamicscontrols) {
            dc.SetBrand(globaldevicedata.brand);
        }
        for (int c = 0; c < 2; c++) {
            SetThermoLimiter(c);
            SetDynamics(c);
        }
    }

    private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
    {
    }

    private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
    {
        if ((bool)e.NewValue) {
            if (globaldevicedata == null) {
                return;
            }
            for (int c = 0; c < 2; c++) {
                dynamicscontrols[c].SetParameter(ref globaldevicedata.dynamicsarray[c]);
                dynamicsdiagram.SetLimiterPoint(c, globaldevicedata.dynamicsarray[c].limiter.threshold);
            }
        }
    }

    public void BringLimterToForeground(int c)
    {
        dynamicsdiagram.ActiveChannel = c;
    }

    private void channel_Click(object sender, RoutedEventArgs e)
    {
        RadioButton rb = sender as RadioButton;
        // Tag holds the channel index as text, e.g. "1" gives channel 1; the Channel setter brings
        // that limiter to the front, then the meters refresh.
        int c = Int32.Parse(rb.Tag.ToString());
        Channel = c;
        SetRealTimeData();
    }

    public void SetDynamics(int c)
    {
        dynamicscontrols[c].SetParameter(ref globaldevicedata.dynamicsarray[c]);
        dynamicsdiagram.SetLimiterPoint(c, globaldevicedata.dynamicsarray[c].limiter.threshold);
    }

    public void SetThermoLimiter(int c)
    {
        dynamicscontrols[c].SetParameter(ref globaldevicedata.dynamicsarray[c]);
        dynamicscontrols[c].SetLimiterActivated(globaldevicedata.dynamicsarray[c].thermolimiter.bypass == 0);
        dynamicsdiagram.SetLimiterPoint(c, globaldevicedata.dynamicsarray[c].limiter.threshold);
    }

    public void SetRealTimeData()
    {
        // Gain reduction is shown only for the selected channel, while both panels get their
        // amplifier gain from the matching input reading.
        dynamicsdiagram.limitergainreduction.Value = globaldevicedata.supermeter_reading.output[Channel].gainred_peaklim;
        dynamicsdiagram.templimitergainreduction.Value = globaldevicedata.supermeter_reading.output[Channel].gainred_thermolim;

        dynamicscontrols[0].setAmplifierGain(globaldevicedata.supermeter_reading.input[0].sens_audioin_dummy8[0], globaldevicedata.configuration.devicetype);
        dynamicscontrols[1].setAmplifierGain(globaldevicedata.supermeter_reading.input[1].sens_audioin_dummy8[0], globaldevicedata.configuration.devicetype);
    }

    public Int32 DiagramNotify(DynamicDiagramControl.NotifyInfo ni)
    {
        switch (ni.ni) {
            case DynamicDiagramControl.NOFIFYINFO.FREQGAIN:
                // The stored threshold is the diagram threshold plus the panel's gain, e.g. -6
                // from the diagram with gain 3 stores -3; the panel is updated, then the limiter
                // is sent to the device. The method returns 0 in every case.
                globaldevicedata.dynamicsarray[Channel].limiter.threshold = ni.dspthreshold + dynamicscontrols[Channel].gain;
                dynamicscontrols[Channel].SetTresh(globaldevicedata.dynamicsarray[Channel].limiter.threshold);
                fnPtrCommand(globaldevicedata.hdev, CMD.LIMITER, Channel, 0, ref globaldevicedata.dynamicsarray[Channel].limiter);
                break;
            default:
                break;
        }
        return (0);
    }

    private void d_Parameter(object sender, RoutedEventArgs e)
    {
        DynamicDiagramParameterEventArgs arg = e as DynamicDiagramParameterEventArgs;
        DynamicDiagramControl ddc = sender as DynamicDiagramControl;

        int c = Int32.Parse(ddc.Tag.ToString());
        // The diagram value is scaled by 10.5, e.g. lim 2 stores a threshold of 21; this path
        // updates only the panel and sends nothing to the device.
        globaldevicedata.dynamicsarray[c].limiter.threshold = 10.5f * arg.lim;
        dynamicscontrols[c].SetParameter(ref globaldevicedata.dynamicsarray[c]);
    }


    private void limiter_Parameter(object sender, RoutedEventArgs e)
    {
        DynamicsParameterEventArgs arg = e as DynamicsParameterEventArgs;
        DynamicControl dc = sender as DynamicControl;
        int c = Int32.Parse(dc.Tag.ToString());

        // Only the limiter and sidechain EQ are taken from the panel; the thermal limiter in the
        // record is left as it was.
        globaldevicedata.dynamicsarray[c].limiter = arg.dynmaics.limiter;
        globaldevicedata.dynamicsarray[c].limitereq = arg.dynmaics.limitereq;
        fnPtrCommand(globaldevicedata.hdev, CMD.LIMITER, c, 0, ref globaldevicedata.dynamicsarray[c].limiter);
        fnPtrCommand(globaldevicedata.hdev, CMD.SIDECHAIN_LIMITER, c, 0, ref globaldevicedata.dynamicsarray[c].limitereq);
        dynamicsdiagram.SetLimiterPoint(c, globaldevicedata.dynamicsarray[c].limiter.threshold);
    }

    private void dynamic_Amplifier(object sender, RoutedEventArgs e)
    {
    }

    public Int32 Channel
    {
        get { return channel; }
        // Setting the channel also makes it the diagram's active limiter.
        set { channel = value; BringLimterToForeground(value); }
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
        // Paste is enabled only while the clipboard holds data in the "MDYNAMICS" format.
        e.CanExecute = Clipboard.ContainsData("MDYNAMICS");
    }

    public void PasteDynamicsCommandExecuted(object sender, ExecutedRoutedEventArgs e)
    {
        // The command only marks itself handled; the paste itself is done in pastedynamics_Click.
        e.Handled = true;
    }

    private void pastedynamics_Click(object sender, RoutedEventArgs e)
    {
        MenuItem mi = sender as MenuItem;
        Int32 c = Int32.Parse(mi.Tag.ToString());

        // Reads Marshal.SizeOf(MDYNAMICS) bytes from the stream's current position, copies them
        // into unmanaged memory and converts them back into the struct, then frees that memory.
        MemoryStream ms = (MemoryStream)Clipboard.GetData("MDYNAMICS");
        DSP.MDYNAMICS x = new DSP.MDYNAMICS();
        int size = Marshal.SizeOf(x);
        byte[] arrayBytes = new byte[size];
        ms.Read(arrayBytes, 0, size);
        IntPtr ptr = Marshal.AllocHGlobal(size);
        Marshal.Copy(arrayBytes, 0, ptr, size);
        x = ((DSP.MDYNAMICS)System.Runtime.InteropServices.Marshal.PtrToStructure(ptr, typeof(DSP.MDYNAMICS)));
        System.Runtime.InteropServices.Marshal.FreeHGlobal(ptr);

        // The pasted block replaces the whole channel record.
        globaldevicedata.dynamicsarray[c] = x;
        // All three parts of the pasted record go to the device: limiter, sidechain EQ and thermal
        // limiter (SPEAKERPROTECTION).
        fnPtrCommand(globaldevicedata.hdev, CMD.LIMITER, c, 0, ref globaldevicedata.dynamicsarray[c].limiter);
        fnPtrCommand(globaldevicedata.hdev, CMD.SIDECHAIN_LIMITER, c, 0, ref globaldevicedata.dynamicsarray[c].limitereq);
        fnPtrCommand(globaldevicedata.hdev, CMD.SPEAKERPROTECTION, c, 0, ref globaldevicedata.dynamicsarray[c].thermolimiter);

        // The panel and diagram are refreshed from the record after the device has been sent the
        // new values.
        dynamicscontrols[c].SetParameter(ref globaldevicedata.dynamicsarray[c]);
        dynamicsdiagram.SetLimiterPoint(c, globaldevicedata.dynamicsarray[c].limiter.threshold);
    }

    private void copydynamics_Click(object sender, RoutedEventArgs e)
    {
        MenuItem mi = sender as MenuItem;
        Int32 c = Int32.Parse(mi.Tag.ToString());

        DSP.MDYNAMICS x = new DSP.MDYNAMICS();
        int size = Marshal.SizeOf(x);
        // The size is measured on a default instance; since the struct type fixes its marshalled
        // layout, the channel's copy has the same size.
        x = globaldevicedata.dynamicsarray[c];
        byte[] arrayBytes = new byte[size];
        MemoryStream ms = new MemoryStream(size);
        IntPtr ptr = Marshal.AllocHGlobal(size);
        Marshal.StructureToPtr(x, ptr, fDeleteOld: true);
        Marshal.Copy(ptr, arrayBytes, 0, size);
        ms.Write(arrayBytes, 0, size);
        // The clipboard gets the MemoryStream holding these bytes, which pastedynamics_Click reads
        // back into a struct.
        Clipboard.SetData("MDYNAMICS", ms);
        Marshal.FreeHGlobal(ptr);
    }
}
}
