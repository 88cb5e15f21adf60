/*
 * A user control that edits the crossover filters of two output channels (index 0 and 1) and keeps
 * three things in step: the shared device data, the device itself through native commands, and a
 * shared Bode plot. An edit from a child control or a drag on the plot updates
 * globaldevicedata.xoverarray[c].xoverex, and Parameter recomputes it with the plot's sample rate.
 * The struct is then sent with fnPtrCommand, and the plot is asked to recalculate and redraw.
 * globaldevicedata and bodeplot are assigned from outside and must be set before Init, Loaded or
 * any handler runs. Channel selects which channel plot notifications act on.
 */
namespace DSPControllerUI {
    using System;
    using System.IO;
    using System.Runtime.InteropServices;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using System.Windows.Markup;
    using DSP;


    /// <summary>
    /// Interaction logic for XOverWindow.xaml
    /// </summary>
    public partial class XOverWindow : UserControl, System.Windows.Markup.IComponentConnector {
        /// <summary>
        /// Shared device state holding the handle hdev, per-channel mute flags, crossover
        /// parameters and the A/B link flag. Every handler reads or writes it directly.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Native commands all take the device handle, a command code, a channel index and a second
        /// index (always 0 here), plus a payload. The returned int is ignored throughout this
        /// class.
        /// </summary>
        [DllImport("RCM28RemoteAmpsUI")]
        static extern int fnPtrCommand(long h, CMD cmd, int c, int idx, ref XOVEREXPARAMETER ptr);        
        [DllImport("RCM28RemoteAmpsUI")]
        static extern int fnFloatCommand(long h, CMD cmd, int c, int idx, float val);        
        [DllImport("RCM28RemoteAmpsUI")]
        static extern int fnIntCommand(long h, CMD cmd, int c, int idx, int val);

        private int fingerprint;

        /// <summary>
        /// Shared plot object. Only Window_IsVisibleChanged checks it for null; every other method
        /// dereferences it directly.
        /// </summary>
        public Bodeplot bodeplot;

        /// <summary>
        /// Both arrays are indexed by channel number, the same number stored as a string in each
        /// control's Tag and used as c below.
        /// </summary>
        public RadioButton[] outp = new RadioButton[2];
        public XOverControl[] xovercontrols = new XOverControl[2];

        /// <summary>
        /// Copies the named XAML elements into the arrays so the rest of the class can address them
        /// by channel index.
        /// </summary>
        public XOverWindow() {
            this.InitializeComponent();
            outp[0] = out1;
            outp[1] = out2;
            
            xovercontrols[0] = xover1;
            xovercontrols[1] = xover2;
        }
        

        /// <summary>
        /// For each channel this fills the child control from the device data, then recomputes the
        /// parameters and the plot curves. Filter point 0 is the high-pass and 1 the low-pass,
        /// matching BodeplotNotify. CalculateFilter0 and CalculateFilter00 run after both points
        /// because the plot builds them from the point curves.
        /// </summary>
        public void Init() {
            for (int i = 0; i < 2; i++) {
                // Mute is stored as an int, so any nonzero value shows as muted.
                xovercontrols[i].SetMute(Convert.ToBoolean(globaldevicedata.mute[i]));
                xovercontrols[i].SetParameter(ref globaldevicedata.xoverarray[i].xoverex);
                globaldevicedata.xoverarray[i].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[i].xoverex);
                bodeplot.CalculateFilter(DATATYPE.MXOVER, i, 0);
                bodeplot.CalculateFilter(DATATYPE.MXOVER, i, 1);

                bodeplot.CalculateFilter0(DATATYPE.MXOVER, i);
                bodeplot.CalculateFilter00(DATATYPE.MXOVER, i);
            }

            SetXOverLinkData();
        }

        /// <summary>
        /// Gives channel 0 a green label and channel 1 an orange one. BodeplotNotify later copies
        /// these styles onto highlighted filter titles.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e) {
            xovercontrols[0].channellabel.Style = (Style)this.FindResource("GreenLabelStyle");
            xovercontrols[1].channellabel.Style = (Style)this.FindResource("OrangeLabelStyle");
            SetXOverLinkData();
        } 
        
        public void SetXOverLinkData() {
            // Any nonzero xoverlinkAB counts as linked. The four l1–l4 elements are visible only
            // while the link button is checked, and a null IsChecked counts as unchecked.
            this.linkbtn.IsChecked = globaldevicedata.xoverlinkAB == 0 ? false : true;
            this.l1.Visibility = 
            this.l2.Visibility =
            this.l3.Visibility =
            this.l4.Visibility = this.linkbtn.IsChecked??false ? Visibility.Visible : Visibility.Hidden; 
        }

        /// <summary>
        /// Stores 1 or 0 from the toggle, then sends it with channel 0 because the link is one
        /// setting for both channels.
        /// </summary>
        private void link_Click(object sender, RoutedEventArgs e) {
            this.globaldevicedata.xoverlinkAB = this.linkbtn.IsChecked??false ? 1 : 0;
            this.l1.Visibility = 
            this.l2.Visibility =
            this.l3.Visibility =
            this.l4.Visibility = this.linkbtn.IsChecked??false ? Visibility.Visible : Visibility.Hidden; 
            
            fnIntCommand(globaldevicedata.hdev, CMD.XOVERLINKAB, 0, 0, globaldevicedata.xoverlinkAB);
        }

        /// <summary>
        /// This handler and the three below copy a toggle's state straight onto the matching Bode
        /// plot display flag.
        /// </summary>
        private void includespeaker_Click(object sender, RoutedEventArgs e) {
            bodeplot.ShowSpeaker = (bool)this.includespeakerbtn.IsChecked;
        }

        private void includedelay_Click(object sender, RoutedEventArgs e) {
            bodeplot.ShowDelay = (bool)this.includedelaybtn.IsChecked;
        }

        private void result_Click(object sender, RoutedEventArgs e) {
            bodeplot.ShowResult = (bool)this.resultbtn.IsChecked;
        }

        private void sum_Click(object sender, RoutedEventArgs e) {
            bodeplot.ShowSum = (bool)this.sumbtn.IsChecked;
        }

        /// <summary>
        /// Recomputes channel c from the stored data and refreshes its control and curves. It sends
        /// nothing to the device and does not call UpdatePolyLine0.
        /// </summary>
        public void FilterUpdated(int c) {

            globaldevicedata.xoverarray[c].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[c].xoverex);
            xovercontrols[c].SetParameter(ref globaldevicedata.xoverarray[c].xoverex);
            bodeplot.CalculateFilter(DATATYPE.MXOVER, c, 0);
            bodeplot.CalculateFilter(DATATYPE.MXOVER, c, 1);
            bodeplot.CalculateFilter0(DATATYPE.MXOVER, c);
            bodeplot.CalculateFilter00(DATATYPE.MXOVER, c);
        }

        /// <summary>
        /// Callback from the plot. Both cases act on the current Channel, not on a channel carried
        /// in ni, and the method always returns 0.
        /// </summary>
        public int BodeplotNotify(Bodeplot.NotifyInfo ni) {
            switch (ni.ni) {
                case Bodeplot.NOFIFYINFO.HIGHLIGHT:
                    // Highlighting gives the title black text in the channel's own label style
                    // (green or orange). Unhighlighting gives white text on BlackLabelStyle.
                    if (ni.b) {
                        switch (ni.filterpoint) {
                            case 0: xovercontrols[Channel].hpfiltertitle.Foreground = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Black);
                                xovercontrols[Channel].hpfiltertitle.Style = xovercontrols[Channel].channellabel.Style;
                                break;
                            case 1: xovercontrols[Channel].lpfiltertitle.Foreground = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Black); 
                                xovercontrols[Channel].lpfiltertitle.Style = xovercontrols[Channel].channellabel.Style;
                                break; 
                        }
                    } else {
                        switch (ni.filterpoint) {
                            case 0: xovercontrols[Channel].hpfiltertitle.Foreground = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White);
                                xovercontrols[Channel].hpfiltertitle.Style = ((Style)(this.FindResource("BlackLabelStyle")));break;
                            case 1: xovercontrols[Channel].lpfiltertitle.Foreground = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White);
                                xovercontrols[Channel].lpfiltertitle.Style = ((Style)(this.FindResource("BlackLabelStyle"))); break; 
                        }
                    }

                    break;
                // The new frequency is read back from the shared struct, so the plot has already
                // written it there. Only the moved filter point is recalculated, then the combined
                // curves and polyline, and the whole struct is sent.
                case Bodeplot.NOFIFYINFO.FREQGAIN:
                    switch (ni.filterpoint) {
                        case 0:
                            xovercontrols[Channel].SetHpFreq(globaldevicedata.xoverarray[Channel].xoverex.xover.hipass.freq);
                            globaldevicedata.xoverarray[Channel].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[Channel].xoverex);
                            bodeplot.CalculateFilter(DATATYPE.MXOVER, Channel, 0);
                            break;
                        case 1:
                            xovercontrols[Channel].SetLpFreq(globaldevicedata.xoverarray[Channel].xoverex.xover.lopass.freq);
                            globaldevicedata.xoverarray[Channel].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[Channel].xoverex);
                            bodeplot.CalculateFilter(DATATYPE.MXOVER, Channel, 1);
                            break;
                    }

                    bodeplot.CalculateFilter0(DATATYPE.MXOVER, Channel);
                    bodeplot.CalculateFilter00(DATATYPE.MXOVER, Channel);
                    bodeplot.UpdatePolyLine0(Channel);

                    fnPtrCommand(globaldevicedata.hdev, CMD.XOVEREX, Channel, 0, ref globaldevicedata.xoverarray[Channel].xoverex);
                    
                    break;
            }
            return 0;
        }
        /// <summary>
        /// The sender's Tag gives the channel; for example, a Tag of "1" yields c = 1. The device
        /// is updated before the plot is recalculated.
        /// </summary>
        private void xover_Parameter(object sender, RoutedEventArgs e) {
            XOverParameterEventArgs e2 = e as XOverParameterEventArgs;
            XOverControl xoc = sender as XOverControl;
            int c = int.Parse(xoc.Tag.ToString());
            globaldevicedata.xoverarray[c].Parameter(bodeplot.GetSampleRate(), ref e2.xover);
            fnPtrCommand(globaldevicedata.hdev, CMD.XOVEREX, c, 0, ref globaldevicedata.xoverarray[c].xoverex);

            bodeplot.CalculateFilter(DATATYPE.MXOVER, c, 0);
            bodeplot.CalculateFilter(DATATYPE.MXOVER, c, 1);
            bodeplot.CalculateFilter0(DATATYPE.MXOVER, c);
            bodeplot.CalculateFilter00(DATATYPE.MXOVER, c);
            bodeplot.UpdatePolyLine0(c);
        }

        /// <summary>
        /// The flag is converted to 1 or 0 before being stored and sent. Only the polyline is
        /// redrawn because the filter shapes do not change.
        /// </summary>
        private void xover_MuteChanged(object sender, RoutedEventArgs e) {
            XOverParameterEventArgs2 e2 = e as XOverParameterEventArgs2;
            XOverControl xoc = sender as XOverControl; 
            int c = int.Parse(xoc.Tag.ToString());
            globaldevicedata.mute[c] = Convert.ToInt32(e2.mute);
            fnIntCommand(globaldevicedata.hdev, CMD.MUTE, c, 0, globaldevicedata.mute[c]);
            bodeplot.UpdatePolyLine0(c);
        }

        /// <summary>
        /// Trim is stored and then sent as a float. CalculateFilter0 runs for both MXOVER and
        /// FIRHEADER on this channel, so every curve that includes the trim is refreshed.
        /// </summary>
        private void xover_TrimChanged(object sender, RoutedEventArgs e) {
            XOverParameterEventArgs2 e2 = e as XOverParameterEventArgs2;
            XOverControl xoc = sender as XOverControl;
            int c = int.Parse(xoc.Tag.ToString());
            globaldevicedata.xoverarray[c].xoverex.trim = e2.trim;
            fnFloatCommand(globaldevicedata.hdev, CMD.TRIM, c, 0, globaldevicedata.xoverarray[c].xoverex.trim);

            bodeplot.CalculateFilter0(DATATYPE.MXOVER, c);
            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, c);

            bodeplot.UpdatePolyLine0(c);
        }


        /// <summary>
        /// Checking rb25db turns Show50db off; any other state turns it on.
        /// </summary>
        private void db_Click(object sender, RoutedEventArgs e) {
            bodeplot.Show50db = !(bool)this.rb25db.IsChecked;
        }
        private void magnitudebtn_Click(object sender, RoutedEventArgs e) {
            bodeplot.ShowMagnitude = (bool)magnitudebtn.IsChecked;
        }

        /// <summary>
        /// The radio button's Tag is the channel number; setting Channel also moves the plot's
        /// active channel.
        /// </summary>
        private void channel_Click(object sender, RoutedEventArgs e) {
            int o = int.Parse((sender as RadioButton).Tag.ToString());
            this.Channel = o;
        }

        public void BringXOverBankToForeground(int c) {
            bodeplot.ActiveChannel = c;
        }
        /// <summary>
        /// Backing field for Channel, 0 by default.
        /// </summary>
        private int channel = 0;
        /// <summary>
        /// The setter forwards the value to bodeplot.ActiveChannel, so the plot and BodeplotNotify
        /// always refer to the same channel. It therefore needs bodeplot to be set.
        /// </summary>
        public int Channel {
            set {
                channel = value;
                BringXOverBankToForeground(value);
            }
            get {
                return channel;
            }
        }
        /// <summary>
        /// Copy can always execute, and paste only when the clipboard holds the "XOVEREX" format.
        /// The Executed handlers do no copying; the work happens in the menu click handlers.
        /// </summary>
        public static RoutedCommand CopyXOverFilterBankCommand = new RoutedCommand("CopyXOverFilterBankCommand", typeof(XOverWindow));
        public static RoutedCommand PasteXOverFilterBankCommand = new RoutedCommand("PasteXOverFilterBankCommand", typeof(XOverWindow));

        public void CopyXOverFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e) { e.CanExecute = true; }
        public void CopyXOverFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e) { }
        public void PasteXOverFilterBankCommandCanExecute(object sender, CanExecuteRoutedEventArgs e) { e.CanExecute = (Clipboard.ContainsData("XOVEREX")); }
        public void PasteXOverFilterBankCommandExecuted(object sender, ExecutedRoutedEventArgs e) { e.Handled = true; }

        /// <summary>
        /// The menu item's Tag gives the target channel. The clipboard data is cast to a
        /// MemoryStream, and Marshal.SizeOf bytes are read from it.
        /// </summary>
        private void pastexoverbank_Click(object sender, RoutedEventArgs e) {
            System.Windows.Controls.MenuItem mi = sender as System.Windows.Controls.MenuItem;
            int c = int.Parse(mi.Tag.ToString());
            

            MemoryStream stream = (MemoryStream)System.Windows.Clipboard.GetData("XOVEREX");

            XOVEREXPARAMETER tmp = new XOVEREXPARAMETER();
            int size = Marshal.SizeOf(tmp);
            byte[] data = new byte[size];
            
            stream.Read(data, 0, size);

            // The bytes go through a temporary unmanaged buffer so PtrToStructure can rebuild the
            // struct. The buffer is freed right after.
            IntPtr ptr = System.Runtime.InteropServices.Marshal.AllocHGlobal(size);
            System.Runtime.InteropServices.Marshal.Copy(data, 0, ptr, size);
            tmp = (XOVEREXPARAMETER)System.Runtime.InteropServices.Marshal.PtrToStructure(ptr, typeof(XOVEREXPARAMETER));
            System.Runtime.InteropServices.Marshal.FreeHGlobal(ptr);

            // The pasted struct replaces the channel's data and is recomputed, sent to the device,
            // then pushed into the control and the plot.
            globaldevicedata.xoverarray[c].xoverex = tmp;
            globaldevicedata.xoverarray[c].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[c].xoverex);          
            fnPtrCommand(globaldevicedata.hdev, CMD.XOVEREX, c, 0, ref globaldevicedata.xoverarray[c].xoverex);
            globaldevicedata.xoverarray[c].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[c].xoverex);
            xovercontrols[c].SetParameter(ref globaldevicedata.xoverarray[c].xoverex);
            bodeplot.CalculateFilter(DATATYPE.MXOVER, c, 0);
            bodeplot.CalculateFilter(DATATYPE.MXOVER, c, 1);
            bodeplot.CalculateFilter0(DATATYPE.MXOVER, c);
            bodeplot.CalculateFilter00(DATATYPE.MXOVER, c);
            bodeplot.UpdatePolyLine0(c);
            
        }

        /// <summary>
        /// Copies the channel's struct into an unmanaged buffer with StructureToPtr, then into a
        /// byte array. The bytes are written to a stream stored under "XOVEREX", the same format
        /// name that paste and its CanExecute check use.
        /// </summary>
        private void copyxoverbank_Click(object sender, RoutedEventArgs e) {
            System.Windows.Controls.MenuItem mi = sender as System.Windows.Controls.MenuItem;
            int c = int.Parse(mi.Tag.ToString());
            
            XOVEREXPARAMETER tmp = new XOVEREXPARAMETER();
            tmp = globaldevicedata.xoverarray[c].xoverex;
            int size = Marshal.SizeOf(tmp);
            byte[] data = new byte[size];
            MemoryStream stream = new MemoryStream(size);
            IntPtr ptr = System.Runtime.InteropServices.Marshal.AllocHGlobal(size);
            System.Runtime.InteropServices.Marshal.StructureToPtr(tmp, ptr, true);
            System.Runtime.InteropServices.Marshal.Copy(ptr, data, 0, size);

            stream.Write(data, 0, size);

            System.Windows.Clipboard.SetData("XOVEREX", stream);

            // The unmanaged buffer is freed only after the bytes are on the clipboard.
            System.Runtime.InteropServices.Marshal.FreeHGlobal(ptr);
        }
        
        /// <summary>
        /// The Bode plot is shared, so becoming visible reclaims it. The handler recomputes both
        /// channels, switches the plot to MXOVER on the current channel and syncs the controls with
        /// the plot's flags. Becoming hidden hides the plot and its delay options.
        /// </summary>
        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e) {
            if (bodeplot == null)
                return;
            if ((bool)e.NewValue) {
                for (int c = 0; c < 2; c++)
                    FilterUpdated(c);

                bodeplot.Visibility = Visibility.Visible;
                bodeplot.Format = DATATYPE.MXOVER;
                bodeplot.ActiveChannel = Channel;

                // Radio state follows the plot; for example, Show50db true checks rb50db and
                // unchecks rb25db.
                this.rb25db.IsChecked = bodeplot.Show50db == true ? false : true;
                this.rb50db.IsChecked = bodeplot.Show50db;

                this.magnitudebtn.IsChecked = bodeplot.ShowMagnitude;
                this.phasebtn.IsChecked = !bodeplot.ShowMagnitude;

                // In the other direction, the toggle buttons drive the plot; a null IsChecked
                // counts as off.
                bodeplot.ShowResult = this.resultbtn.IsChecked ?? false;
                bodeplot.ShowSum = this.sumbtn.IsChecked ?? false;
                bodeplot.ShowSpeaker = this.includespeakerbtn.IsChecked ?? false;
                bodeplot.ShowDelay = this.includedelaybtn.IsChecked ?? false;

                bodeplot.delayoptions.Visibility = Visibility.Visible;
                bodeplot.SetTempValue();
                bodeplot.SetAllDelays();
            }
            else {
                bodeplot.Visibility = Visibility.Hidden;
                bodeplot.delayoptions.Visibility = Visibility.Hidden;
            }
        }
    }
}
