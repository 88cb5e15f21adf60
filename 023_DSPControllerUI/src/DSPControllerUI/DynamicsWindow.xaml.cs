/*
 * A WPF user control that shows and edits the limiter settings of up to eight device output
 * channels, with one detail panel for the selected channel and a diagram that plots every
 * channel's limiter threshold. All state lives in the shared globaldevicedata object. The view
 * handlers read its dynamicsarray to refresh the panel and the diagram. Edits from the diagram,
 * the panel or a clipboard paste write into that array and then send the changed structure to the
 * device through the native fnPtrCommand entry point. Setting Channel drives the refresh path: it
 * moves the diagram's active channel, reloads the panel, recolours its label and reapplies the amp
 * gain.
 */
namespace DSPControllerUI
{
using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Markup;
using System.IO;
using System.IO.Ports;
using System.Windows.Threading;

/// <summary>
/// Interaction logic for DynamicsWindow.xaml
/// </summary>
public partial class DynamicsWindow : UserControl
{
    /// <summary>
    /// Shared device state, null until the owner assigns it; the size, visibility and load handlers
    /// return early while it is null, but the click and parameter handlers use it directly.
    /// </summary>
    public DEVICE globaldevicedata;

    int fingerprint = 0;
    /// <summary>
    /// Backing field for Channel, the zero-based index (0 to 7) of the output shown in the panel;
    /// code that reads this field directly skips the refresh that the Channel setter performs.
    /// </summary>
    int channel = 0;

    /// <summary>
    /// Static, so one command object is shared by every instance of the control; the CanExecute and
    /// Executed handlers are further down.
    /// </summary>
    public static RoutedCommand CopyDynamicsCommand = new RoutedCommand("CopyDynamicsCommand", typeof(DynamicsWindow));
    public static RoutedCommand PasteDynamicsCommand = new RoutedCommand("PasteDynamicsCommand", typeof(DynamicsWindow));

        /// <summary>
        /// The three overloads bind the same native entry point and differ only in the structure
        /// passed by ref, so each limiter block is marshalled with its own layout; h is the device
        /// handle taken from hdev and CMD selects which block the device updates.
        /// </summary>
        [DllImport("BELLEVELRemoteAmpsUI", EntryPoint = "fnPtrCommand")]
    private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref DSP.MLIMITER ptr);

        [DllImport("BELLEVELRemoteAmpsUI", EntryPoint = "fnPtrCommand")]
    private static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref DSP.MLIMITEREQ ptr);

[DllImport("BELLEVELRemoteAmpsUI", EntryPoint = "fnPtrCommand")]
    private static extern int fnPtrCommand(long h, CMD cmd,int c,int idx, ref DSP.MTHERMOLIMITER ptr);
    /// <summary>
    /// Maps the radio buttons out1 to out8 to channel indexes, so setNrOfChannels can relabel or
    /// hide them by number.
    /// </summary>
    public RadioButton[] outp = new RadioButton[8];
    public Label[] label = new Label[8];
    /// <summary>
    /// Only slot 0 is filled: one panel is rebound whenever the channel changes, so loops over this
    /// array must skip the null slots.
    /// </summary>
    private DynamicControl[] dynamicscontrols = new DynamicControl[8];
    public DynamicsWindow()
    {
        InitializeComponent();
        this.outp[0] = this.out1;
        this.outp[1] = this.out2;
        this.outp[2] = this.out3;
        this.outp[3] = this.out4;
        this.outp[4] = this.out5;
        this.outp[5] = this.out6;
        this.outp[6] = this.out7;
        this.outp[7] = this.out8;

        this.dynamicscontrols[0] = this.dynamic1;
            // Threshold drags in the diagram come back through DiagramNotify.
            this.dynamicsdiagram.DiagramNotify = new DynamicDiagramControl.DiagramNotifier(this.DiagramNotify);
    }

private void dynamicsdiagram_SizeChanged(object sender, SizeChangedEventArgs e)
{
    // Plotted positions depend on the diagram's size, so every resize replots all eight threshold
    // points.
    if(this.globaldevicedata == null)
        return;
    for (int i = 0; i<8; i++)
    {
        this.dynamicsdiagram.SetLimiterPoint(i,this.globaldevicedata.dynamicsarray[i].limiter.threshold);
        if(i == this.Channel)
            this.dynamicscontrols[0].SetLimiterActivated((globaldevicedata.dynamicsarray[i].thermolimiter.bypass==0));
        }
}

private void dynamicsdiagram_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
{
  if ((bool)e.NewValue)
    {
        // A diagram that has not been laid out yet has width 0, so plotting waits until it has a
        // real size.
        if ((this.globaldevicedata != null) && this.dynamicsdiagram.ActualWidth > 0.0)
        {
            for (int i = 0; i < 8; i++)
            {
                this.dynamicsdiagram.SetLimiterPoint(i, this.globaldevicedata.dynamicsarray[i].limiter.threshold);
                    if (i == this.Channel)
                    {
                        this.dynamicscontrols[0].SetLimiterActivated((globaldevicedata.dynamicsarray[i].thermolimiter.bypass == 0));
                        this.dynamicscontrols[0].SetTresh(globaldevicedata.dynamicsarray[i].limiter.threshold);
                        this.dynamicscontrols[0].SetAmplifier(globaldevicedata.amplifier[i]);
                    }

                }
        }
        UpdateLabelColor();
    }
}

private void UserControl_Loaded(object sender, RoutedEventArgs e)
{
    // Green is the style UpdateLabelColor uses for channel 0, and it is applied before the null
    // check so the label is styled even when no device data is present.
    dynamicscontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle");
    if (this.globaldevicedata == null)
        return;
            {
                // The diagram gets the same object reference, so both controls read and write the
                // same arrays.
                this.dynamicsdiagram.globaldevicedata = globaldevicedata;

    foreach(DynamicControl dynamicscontrol in dynamicscontrols)
    {
        if(dynamicscontrol != null)
                    dynamicscontrol.SetBrand(globaldevicedata.brand);
    }

        // For every channel both calls plot the threshold point; only the selected channel also
        // loads its parameters into the panel.
        for(int c = 0; c < 8; c++)
        {
        this.SetThermoLimiter(c);
        this.SetDynamics(c);
        }


            }


}

private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
{

}

private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
{
    if ((bool)e.NewValue)
    {
        if (this.globaldevicedata == null)
            return;
        for (int i = 0; i < 8; i++)
        {
                if (i == this.Channel)
                    this.dynamicscontrols[0].SetParameter(ref this.globaldevicedata.dynamicsarray[i]);
            this.dynamicsdiagram.SetLimiterPoint(i, this.globaldevicedata.dynamicsarray[i].limiter.threshold);
        }
    }
    }

    /// <summary>
    /// Maps the channel index to a named style resource: 1 gives orange, 7 gives gray, and 0 or any
    /// value outside 1 to 7 gives green.
    /// </summary>
    void UpdateLabelColor()
    {
        switch (this.Channel)
        {
            case 1:
                this.dynamicscontrols[0].channellabel.Style = (Style)FindResource("OrangeLabelStyle");
                    break;
            case 2:
                this.dynamicscontrols[0].channellabel.Style = (Style)FindResource("RedLabelStyle");
                break;
            case 3:
                this.dynamicscontrols[0].channellabel.Style = (Style)FindResource("YellowLabelStyle");
                    break;
            case 4:
                this.dynamicscontrols[0].channellabel.Style = (Style)FindResource("LightBlueLabelStyle");
                break;
            case 5:
                this.dynamicscontrols[0].channellabel.Style = (Style)FindResource("MagentaLabelStyle");
                break;
            case 6:
                this.dynamicscontrols[0].channellabel.Style = (Style)FindResource("WhiteLabelStyle");
                    break;
            case 7:
                this.dynamicscontrols[0].channellabel.Style = (Style)FindResource("GrayLabelStyle");
                    break;
            default:
                this.dynamicscontrols[0].channellabel.Style = (Style)FindResource("GreenLabelStyle");
                    break;
        }
    }

    /// <summary>
    /// Runs from the Channel setter after the channel field has been assigned, so the caption
    /// lookup by this.channel uses the same index as c.
    /// </summary>
    public void BringLimterToForeground(int c)
    {
            dynamicsdiagram.ActiveChannel = c;
        this.SetDynamics(c);

        // The caption comes from the tgx label list when bellevel is true and from the ipx list
        // otherwise.
        this.dynamicscontrols[0].Caption = (this.globaldevicedata.bellevel == true) ? this.globaldevicedata.tgxchannellabel[this.channel].ToUpper() : this.globaldevicedata.ipxchannellabel[this.channel].ToUpper();
        // limiter_Parameter reads this Tag to learn which channel the panel's edits belong to, so
        // it has to be updated on every switch.
        this.dynamicscontrols[0].Tag = c;
        this.SetDynamics(c);
        UpdateLabelColor();

        this.SetAmpGain();
    }

public  void setNrOfChannels()
    {
        // Button captions are replaced only in bellevel mode; otherwise they keep their XAML
        // content.
        if(this.globaldevicedata.bellevel == true)
        {
            for (int i = 0; i<this.globaldevicedata.nrofchannels; i++)
            {
                this.outp[i].Content = this.globaldevicedata.tgxchannellabel[i].ToUpper();
            }
            this.dynamicscontrols[0].Caption = this.globaldevicedata.tgxchannellabel[this.channel].ToUpper();
        }
        // Hides the buttons from nrofchannels up to 7; for example, 4 channels hides out5 to out8,
        // and the diagram update inside the loop runs once per hidden button, so it does not run
        // at all when all 8 channels are present.
        for (int i = this.globaldevicedata.nrofchannels; i<8; i++)
        {
            this.outp[i].Visibility = Visibility.Hidden;

            this.dynamicsdiagram.setNrOfChannels();
        }

    }

private void channel_Click(object sender, RoutedEventArgs e)
{
  // The radio button's Tag holds the channel index as text; int.Parse throws if it is not a
  // number.
  int  nr = int.Parse((sender as RadioButton).Tag.ToString());

    // Assigning the property, not the field, triggers the full refresh before the meters and gain
    // are read.
    this.Channel = nr;

    SetRealTimeData(); 

    this.SetAmpGain();

}

public void SetDynamics(int c)
{
    if(c == this.Channel)
        this.dynamicscontrols[0].SetParameter(ref globaldevicedata.dynamicsarray[c]);
    this.dynamicsdiagram.SetLimiterPoint(c,this.globaldevicedata.dynamicsarray[c].limiter.threshold);
}

public void SetThermoLimiter(int c)
{
        if(c == this.Channel)
        {
            this.dynamicscontrols[0].SetParameter(ref globaldevicedata.dynamicsarray[c]);
            this.dynamicscontrols[0].SetLimiterActivated(globaldevicedata.dynamicsarray[c].thermolimiter.bypass==0);

        }
        this.dynamicsdiagram.SetLimiterPoint(c, this.globaldevicedata.dynamicsarray[c].limiter.threshold);
}

    public void SetRealTimeData()
    {
        // Takes a one-time snapshot of the selected channel's peak-limiter and thermal-limiter
        // gain reduction from the current meter reading.
        this.dynamicsdiagram.limitergainreduction.Value = (double)this.globaldevicedata.supermeter_reading.output[this.Channel].gainred_peaklim;
        this.dynamicsdiagram.templimitergainreduction.Value = (double)this.globaldevicedata.supermeter_reading.output[this.Channel].gainred_thermolim;
    }

public void SetAmpGain()
{
    dynamicsdiagram.SetLimiterPoint(this.channel, this.globaldevicedata.dynamicsarray[this.channel].limiter.threshold);
    this.dynamicscontrols[0].setAmplifierGain(globaldevicedata.devicesetting.amp_gain[this.channel]);

}

public int Channel
{
    get { return this.channel; }
    // The setter refreshes every time, even when the value is unchanged.
    set {
        this.channel = value;
        this.BringLimterToForeground(value); }
}

public void CopyDynamicsCommandCanExecute(Object sender, CanExecuteRoutedEventArgs e)
{
    e.CanExecute = true;
}

public void CopyDynamicsCommandExecuted(Object sender, ExecutedRoutedEventArgs e)
{

}

public void PasteDynamicsCommandCanExecute(Object sender, CanExecuteRoutedEventArgs e)
{
    // Paste is enabled only while the clipboard holds the custom format written by
    // copydynamics_Click.
    e.CanExecute = Clipboard.ContainsData("MDYNAMICS");
}

public void PasteDynamicsCommandExecuted(Object sender, ExecutedRoutedEventArgs e)
{
    e.Handled = true;
}

/// <summary>
/// Only FREQGAIN notifications are handled: the new threshold is stored for the selected channel,
/// shown in the panel and sent to the device as the limiter block. The native return value is
/// ignored and the method always returns 0.
/// </summary>
public int DiagramNotify(DynamicDiagramControl.NotifyInfo ni)
{
           DynamicDiagramControl.NOFIFYINFO np = ni.ni;
           if (np == DynamicDiagramControl.NOFIFYINFO.FREQGAIN)
           {
               
            globaldevicedata.dynamicsarray[this.Channel].limiter.threshold = ni.threshold;
            this.dynamicscontrols[0].SetTresh(globaldevicedata.dynamicsarray[this.Channel].limiter.threshold);
            fnPtrCommand(globaldevicedata.hdev, CMD.LIMITER, Channel, 0, ref globaldevicedata.dynamicsarray[this.Channel].limiter);
           }
    return 0;
}

private void d_Parameter(object sender, RoutedEventArgs e)
{
   DynamicDiagramParameterEventArgs pi = e as DynamicDiagramParameterEventArgs;
   DynamicDiagramControl d = sender as DynamicDiagramControl;

    int c = int.Parse(d.Tag.ToString());

    // The diagram's lim value is scaled by 10.5, so a lim of 2 stores a threshold of 21; this path
    // updates only local data and the panel, not the device.
    this.globaldevicedata.dynamicsarray[c].limiter.threshold = 10.5f * pi.lim;
    if (c == this.Channel)
        this.dynamicscontrols[0].SetParameter(ref this.globaldevicedata.dynamicsarray[c]);
}

private void limiter_Parameter(object sender, RoutedEventArgs e)
{
    DynamicsParameterEventArgs pi = e as DynamicsParameterEventArgs;
    DynamicControl d = sender as DynamicControl;

    int c = int.Parse(d.Tag.ToString());

    // Only the limiter and sidechain-EQ blocks are taken from the event; the thermolimiter block
    // is left as it was.
    this.globaldevicedata.dynamicsarray[c].limiter = pi.dynmaics.limiter;
    this.globaldevicedata.dynamicsarray[c].limitereq = pi.dynmaics.limitereq;

    fnPtrCommand(globaldevicedata.hdev, CMD.LIMITER, c, 0, ref this.globaldevicedata.dynamicsarray[c].limiter);
         fnPtrCommand(globaldevicedata.hdev, CMD.SIDECHAIN_LIMITER, c, 0, ref this.globaldevicedata.dynamicsarray[c].limitereq);

    this.dynamicsdiagram.SetLimiterPoint(c, this.globaldevicedata.dynamicsarray[c].limiter.threshold);
}

private void dynamic_Amplifier(object sender, RoutedEventArgs e)
{
}

/// <summary>
/// The menu item's Tag names the target channel, and the clipboard stream is read as exactly
/// Marshal.SizeOf(MDYNAMICS) bytes, the same count the copy handler wrote.
/// </summary>
private void pastedynamics_Click(object sender, RoutedEventArgs e)
{
    MenuItem m = sender as MenuItem;
    int c = int.Parse(m.Tag.ToString()); 
    MemoryStream mem = (MemoryStream)Clipboard.GetData("MDYNAMICS");
    DSP.MDYNAMICS md = new DSP.MDYNAMICS();
    int m_sz = Marshal.SizeOf(md);
    byte[] tmp_m = new byte[m_sz];
    mem.Read(tmp_m, 0, m_sz);
    // PtrToStructure needs a pointer, so the bytes go through an unmanaged buffer that is freed
    // right after the structure is rebuilt.
    IntPtr i = Marshal.AllocHGlobal(m_sz);
    Marshal.Copy(tmp_m, 0, i, m_sz);
    md = (DSP.MDYNAMICS)Marshal.PtrToStructure(i, typeof(DSP.MDYNAMICS));
    Marshal.FreeHGlobal(i);
    // The whole structure is replaced, so all three blocks are then sent to the device.
    this.globaldevicedata.dynamicsarray[c] = md;

    fnPtrCommand(globaldevicedata.hdev, CMD.LIMITER, c, 0, ref globaldevicedata.dynamicsarray[c].limiter);
    fnPtrCommand(globaldevicedata.hdev, CMD.SIDECHAIN_LIMITER, c, 0, ref globaldevicedata.dynamicsarray[c].limitereq);
    fnPtrCommand(globaldevicedata.hdev, CMD.SPEAKERPROTECTION, c, 0, ref globaldevicedata.dynamicsarray[c].thermolimiter);

    if (c == this.channel)
        this.dynamicscontrols[0].SetParameter(ref globaldevicedata.dynamicsarray[c]);
            // The diagram point is updated for any channel, while the panel is refreshed only for
            // the selected one.
            dynamicsdiagram.SetLimiterPoint(c, this.globaldevicedata.dynamicsarray[c].limiter.threshold);
}

/// <summary>
/// Converts the channel's whole dynamics structure to raw bytes through an unmanaged buffer and
/// places them on the clipboard in a MemoryStream under the custom MDYNAMICS format.
/// </summary>
private void copydynamics_Click(object sender, RoutedEventArgs e)
{
    MenuItem m = sender as MenuItem;
    int c = int.Parse(m.Tag.ToString());
    DSP.MDYNAMICS md = new DSP.MDYNAMICS();
    int m_size = Marshal.SizeOf(md);
    md = this.globaldevicedata.dynamicsarray[c];
    byte[] sdata = new byte[m_size];
    MemoryStream mem = new MemoryStream(m_size);
    IntPtr i = Marshal.AllocHGlobal(m_size);
    Marshal.StructureToPtr(md, i, true);
    Marshal.Copy(i, sdata, 0, m_size);
    mem.Write(sdata, 0, m_size);
    Clipboard.SetData("MDYNAMICS", mem);
    Marshal.FreeHGlobal(i);
}
    }
}
