/*
 * Code-behind for a WPF user control that shows one channel's signal flow as a set of small
 * preview controls for EQ, delay, crossover, FIR, dynamics, misc settings and routing. When the
 * control loads with a device object already assigned, it hands that shared object to each preview
 * control. Clicking a preview collapses this view and asks the main window to open the matching
 * detail dialog, usually after checking the matching toggle button there. Preset commands go to a
 * native library through fnPtrCommand with the device handle, and every such call is skipped when
 * the handle is zero. Copy packs the current settings into a fixed-layout struct and puts its
 * bytes on the clipboard under a custom format name; paste reads those bytes back and pushes each
 * part into the preview controls.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Shapes;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Input;


namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for SignalFlowWindow.xaml
    /// </summary>
    public partial class SignalFlowWindow : System.Windows.Controls.UserControl
    {
        
        /// <summary>
        /// All three declarations bind to the same native entry point and differ only in how the
        /// last argument is marshalled. This one passes a .NET string with default marshalling. No
        /// caller here reads the int result.
        /// </summary>
        [DllImport("RCM28DSPUI", EntryPoint = "fnPtrCommand")]
        static extern int fnPtrCommand(Int64 h, CMD cmd, int c, int idx, string s);
        /// <summary>
        /// Pointer overload; the import and export handlers pass IntPtr.Zero through it.
        /// </summary>
        [DllImport("RCM28DSPUI", EntryPoint = "fnPtrCommand")]
        static extern int fnPtrCommand(Int64 h, CMD cmd, int c, int idx, IntPtr ptr);
        /// <summary>
        /// Passes a bool by reference, so the native side can write a value back into the caller's
        /// variable.
        /// </summary>
        [DllImport("RCM28DSPUI", EntryPoint = "fnPtrCommand")]
        static extern int fnPtrCommand(Int64 h, CMD cmd, int c, int idx, ref bool b);
        
        /// <summary>
        /// Handlers other than UserControl_Loaded read this without a null check, so it must be
        /// assigned before the control is loaded or receives input.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Set to true only once UserControl_Loaded has wired the preview controls.
        /// </summary>
        private bool enable_events = false;
        /// <summary>
        /// The tooltip preview rectangle; mastereq_ToolTipOpening resizes it each time that tooltip
        /// opens.
        /// </summary>
        private System.Windows.Shapes.Rectangle r;
        private VisualBrush vb;
        private ToolTip tt;

        /// <summary>
        /// Sequential layout with Pack = 4 gives a fixed byte image, so Marshal.SizeOf,
        /// StructureToPtr and PtrToStructure agree. That image is the clipboard payload used by
        /// copy and paste. The title is marshalled into an inline 30-character buffer, so longer
        /// titles are cut on copy. Each array is inline with one element, matching the single
        /// channel that both loops handle.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 4)]
        struct PRESET
        {
            public int config;
            [MarshalAs (UnmanagedType.ByValTStr, SizeConst = 30 )]
            public string title;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
            public INPUTCHANNEL[] ic;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
            public DSP.MROUTING[] routing;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
            public DSP.OUTPUTCHANNEL[] oc;
        }

        /// <summary>
        /// Input-side settings for one channel: master EQ bank, graphic EQ bank and master delay.
        /// copypreset_Click fills them into PRESET.ic.
        /// </summary>
        public struct INPUTCHANNEL
        {
            public DSP.EQBANK mastereqb;
            public DSP.GRAPHICEQBANK graphiceqb;
            public DSP.MDELAY mastermdly;
        }

        /// <summary>
        /// Both commands are owned by this control type; the CanExecute and Executed handlers are
        /// further down.
        /// </summary>
        public static RoutedCommand CopyPresetCommand = new RoutedCommand("CopyPresetCommand", typeof(SignalFlowWindow));
        public static RoutedCommand PastePresetCommand = new RoutedCommand("PastePresetCommand", typeof(SignalFlowWindow));


        /// <summary>
        /// Builds the tooltip content: a zero-margin, zero-padding ToolTip holding a Grid whose
        /// only child is rectangle r.
        /// </summary>
        void CreatePreviewTooltip()
        {

            vb = new VisualBrush();
            vb.AutoLayoutContent = true;
            Grid g = new Grid();
            r = new Rectangle();
            g.Children.Add(r);
            tt = new ToolTip();
            tt.Margin = new Thickness(0);
            tt.Padding = new Thickness(0);
            tt.Content = g;



        }


        /// <summary>
        /// InitializeComponent must run first so the named XAML elements exist. The tooltip objects
        /// are built afterwards, so r exists before any ToolTipOpening handler runs.
        /// </summary>
        public SignalFlowWindow()
        {
            InitializeComponent();
            CreatePreviewTooltip();
        }

        /// <summary>
        /// Fills slot 0 of each preview array with its named XAML control, so the copy and paste
        /// loops can reach it by index. It then shares the device object with each control. If
        /// globaldevicedata is still null, nothing is wired and enable_events stays false. Running
        /// this again on a later Loaded event only reassigns the same references.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            if (globaldevicedata != null)
            {
                minichanneleq[0] = minichanneleq1;
                minioutputdelay[0] = minioutputdelay1;
                minilinearrayeq[0] = minilinearrayeq1;
                minilinearraydelay[0] = minilinearraydelay1;
                minifir[0] = minifir1;
                minixover[0] = minixover1;
                minimisc[0] = minimisc1;
                minidynamics[0] = minidynamics1;

                minichanneleq1.globaldevicedata = globaldevicedata;
                minilinearrayeq1.globaldevicedata = globaldevicedata;
                minioutputdelay1.globaldevicedata = globaldevicedata;
                minilinearraydelay1.globaldevicedata = globaldevicedata;
                minixover1.globaldevicedata = globaldevicedata;
                minifir1.globaldevicedata = globaldevicedata;
                minidynamics1.globaldevicedata = globaldevicedata;
                
                // This chained assignment also reaches minimisc1 and minirouting, which the lines
                // above do not cover.
                minixover1.globaldevicedata = minimisc1.globaldevicedata = minirouting.globaldevicedata = globaldevicedata;
                enable_events = true;
                
            }



        }


        public void showSideChainLimiterMessage(bool b)
        {
        }

        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {


        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
        }

        public void SetPresetTitle(string v)
        {
        }

        public void SetLoadedPreset(string v)
        {
            var loaded = globaldevicedata.devicesetting.loadedpreset;
        }

        /// <summary>
        /// Whatever v is, enable_events ends up true.
        /// </summary>
        public void DirtyFlag(bool v)
        {
            enable_events = false;
            enable_events = true;
        }

        /// <summary>
        /// Each array has one slot per channel, and there is one channel here. The slots stay null
        /// until UserControl_Loaded fills index 0, and the copy and paste handlers depend on that
        /// having happened.
        /// </summary>
        public MiniEQControl[] minichanneleq = new MiniEQControl[1];
        public MiniDelayControl[] minioutputdelay = new MiniDelayControl[1];
        public MiniEQControl[] minilinearrayeq = new MiniEQControl[1];
        public MiniDelayControl[] minilinearraydelay = new MiniDelayControl[1];
        public MiniFirControl[] minifir = new MiniFirControl[1];
        public MiniXOverControl[] minixover = new MiniXOverControl[1];
        public MiniMiscControl[] minimisc = new MiniMiscControl[1];
        public MiniDynamicsControl[] minidynamics = new MiniDynamicsControl[1];

        /// <summary>
        /// Sizes the preview to a third of this control's current size; for example, a 900 by 600
        /// control gives a 300 by 200 rectangle.
        /// </summary>
        private void mastereq_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
            r.Height = this.ActualHeight / 3;
            r.Width = this.ActualWidth / 3;
        }

        private void mastereq_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
        }


        private void masterdelay_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
        }

        private void masterdelay_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
        }

        private void graphiceq_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
        }

        private void channeleq_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
        }

        /// <summary>
        /// Only checks the main window's toggle; whatever that button's checked handler does
        /// follows from it.
        /// </summary>
        private void channeleq_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            globaldevicedata.mainwindow.channeleqbtn.IsChecked = true;
        }

        private void linearrayeq_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
        }

        private void linearrayeq_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            globaldevicedata.mainwindow.linearrayeqbtn.IsChecked = true;
        }

        private void linearraydelay_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
        }

        private void linearraydelay_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            globaldevicedata.mainwindow.linearraydelaybtn.IsChecked = true;
        }

        private void outputdelay_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
        }

        private void outputdelay_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            globaldevicedata.mainwindow.outputdelaybtn.IsChecked = true;
        }

        private void xover_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
        }

        private void xover_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            globaldevicedata.mainwindow.xoverbtn.IsChecked = true;
        }

        private void fir_ToolTipOpening(object sender, ToolTipEventArgs e)
        {

        }

        private void fir_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            globaldevicedata.mainwindow.firbtn.IsChecked = true;
        }

        private void dynamics_ToolTipOpening(object sender, ToolTipEventArgs e)
        {

        }

        private void dynamics_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            globaldevicedata.mainwindow.dynamicsbtn.IsChecked = true;
        }

        /// <summary>
        /// The preview's Tag must hold an integer string; a non-numeric Tag throws FormatException.
        /// This view collapses before the dialog opens. Unlike the other preview handlers, this one
        /// checks no toggle button.
        /// </summary>
        private void minimastereq_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniEQControl m = sender as MiniEQControl;
            int i = int.Parse(m.Tag.ToString());
            this.Visibility = System.Windows.Visibility.Collapsed;
            globaldevicedata.mainwindow.ShowMasterEQDialog(i);
        }

        private void minilinearrayeq_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniEQControl m = sender as MiniEQControl;
            int i = int.Parse(m.Tag.ToString());
            globaldevicedata.mainwindow.linearrayeqbtn.IsChecked = true;
            this.Visibility = System.Windows.Visibility.Collapsed;
            globaldevicedata.mainwindow.ShowArrayEQDialog(i);
        }

        /// <summary>
        /// Checks the speaker EQ toggle, collapses this view, then opens the dialog for the channel
        /// index taken from Tag.
        /// </summary>
        private void minichanneleq_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniEQControl m = sender as MiniEQControl;
            int i = int.Parse(m.Tag.ToString());
            globaldevicedata.mainwindow.channeleqbtn.IsChecked = true;
            this.Visibility = System.Windows.Visibility.Collapsed;
            globaldevicedata.mainwindow.ShowSpeakerEQDialog(i);
        }

        /// <summary>
        /// The Tag is still parsed, so it must be numeric even though the delay dialogs are opened
        /// without a channel argument.
        /// </summary>
        private void minimasterdelay_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniDelayControl m = sender as MiniDelayControl;
            int i = int.Parse(m.Tag.ToString());
            this.Visibility = System.Windows.Visibility.Collapsed;
            globaldevicedata.mainwindow.ShowMasterDelayDialog();
        }

        private void minilinearraydelay_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniDelayControl m = sender as MiniDelayControl;
            int i = int.Parse(m.Tag.ToString());
            globaldevicedata.mainwindow.linearraydelaybtn.IsChecked = true;
            this.Visibility = System.Windows.Visibility.Collapsed;
            globaldevicedata.mainwindow.ShowArrayDelayDialog();
        }

        private void minioutputdelay_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniDelayControl m = sender as MiniDelayControl;
            int i = int.Parse(m.Tag.ToString());
            globaldevicedata.mainwindow.outputdelaybtn.IsChecked = true;
            this.Visibility = System.Windows.Visibility.Collapsed;
            globaldevicedata.mainwindow.ShowSpeakerDelayDialog();
        }

     
        /// <summary>
        /// Same pattern as the EQ previews: the toggle is checked, the view collapses, and the
        /// dialog gets the channel index from Tag.
        /// </summary>
        private void minixover_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniXOverControl m = sender as MiniXOverControl;
            int i = int.Parse(m.Tag.ToString());
            globaldevicedata.mainwindow.xoverbtn.IsChecked = true;
            this.Visibility = System.Windows.Visibility.Collapsed;
            globaldevicedata.mainwindow.ShowXOverDialog(i);
        }

        private void minifir_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniFirControl m = sender as MiniFirControl;
            int i = int.Parse(m.Tag.ToString());
            globaldevicedata.mainwindow.firbtn.IsChecked = true;
            this.Visibility = System.Windows.Visibility.Collapsed;
            globaldevicedata.mainwindow.ShowFIRDialog(i);
        }

        private void minidynamics_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniDynamicsControl m = sender as MiniDynamicsControl;
            int i = int.Parse(m.Tag.ToString());
            globaldevicedata.mainwindow.dynamicsbtn.IsChecked = true;
            this.Visibility = System.Windows.Visibility.Collapsed;
            globaldevicedata.mainwindow.ShowDynamicsDialog(i);
        }

        /// <summary>
        /// Sends the load command only after the user answers Yes to the warning; the default
        /// button is No. An explicit NUL is appended to the local copy of the name before it is
        /// marshalled, and the caller's string is untouched.
        /// </summary>
        void LoadPreset(LoadPresetSelection sender, string p, ref System.Windows.Controls.Label l, int tag)
        {
            MessageBoxResult msgres = System.Windows.MessageBox.Show("Be aware that loading a program that does not fit to the connected loudspeakers may damage them!\nAlso be aware that the actual data will be lost if they have not been stored, yet!\n\nAre you sure you want to proceed?", "Preset Recall", MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No, MessageBoxOptions.None);
            if (msgres == MessageBoxResult.Yes)
            {
                p = p + '\0';
                if (globaldevicedata.hdev != 0)
                {
                    fnPtrCommand(globaldevicedata.hdev, CMD.LOADPRESET, 0, 0, p);
                }
            }
        }

        /// <summary>
        /// Unlike LoadPreset, this sends its command without asking for confirmation.
        /// </summary>
        void SavePreset(LoadPresetSelection sender, string p, ref System.Windows.Controls.Label l, int tag)
        {
            p = p + '\0';
            if (globaldevicedata.hdev != 0)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.SAVEPRESET, 0, 0, p);
            }
        }

        /// <summary>
        /// Same as SavePreset, but sends INITIALPRESET with the NUL-terminated name.
        /// </summary>
        void InitialPreset(LoadPresetSelection sender, string p, ref System.Windows.Controls.Label l, int tag)
        {
            p = p + '\0';
            if (globaldevicedata.hdev != 0)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.INITIALPRESET, 0, 0, p);
            }
        }

        private void store_Click(object sender, RoutedEventArgs e)
        {
        }

       

        /// <summary>
        /// The sender must be a Button with a numeric Tag; otherwise the cast or the parse throws.
        /// </summary>
        private void storeas_recall_Click(object sender, RoutedEventArgs e)
        {
            int tag = int.Parse((sender as Button).Tag.ToString());
            new LoadPresetSelection();
        }

        /// <summary>
        /// Return and Tab are marked handled, so Tab does not move focus. The title sent comes from
        /// globaldevicedata.presettitle, not from the text of the sender. Escape is only swallowed.
        /// </summary>
        private void presettitle_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if ((e.Key == Key.Return)|| (e.Key == Key.Tab))
            {
                e.Handled = true;

                if (globaldevicedata.hdev != 0)
                    fnPtrCommand(globaldevicedata.hdev, CMD.PRESETTITLE, 0, 0, globaldevicedata.presettitle);
            }
            else if (e.Key == Key.Escape)
            {
                e.Handled = true;
            }
        }

        private void presettitle_LostFocus(object sender, RoutedEventArgs e)
        {
        }

        private void UserControl_LoadPresetSelectionParameter(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Passes a null pointer as the last argument, so the command carries no data from this
        /// side.
        /// </summary>
        private void importpreset_Click(object sender, RoutedEventArgs e)
        {
            if (globaldevicedata.hdev != 0)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.IMPORTPRESET, 0, 0, IntPtr.Zero);
            }
        }

        private void exportpreset_Click(object sender, RoutedEventArgs e)
        {
            if (globaldevicedata.hdev != 0)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.EXPORTPRESET, 0, 0, IntPtr.Zero);
            }
        }

        public void CopyPresetCommandPreviewCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
         }

        /// <summary>
        /// Copy is always enabled, because copypreset_Click builds its payload from device data
        /// rather than from a selection.
        /// </summary>
        public void CopyPresetCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public void CopyPresetCommandPreviewExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        public void CopyPresetCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            
        }

        /// <summary>
        /// Paste is enabled only while the clipboard holds the same custom format name that
        /// copypreset_Click writes.
        /// </summary>
        public void PastePresetCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = Clipboard.ContainsData("RCM28PRESETDATA");
        }

        public void PastePresetCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }


        /// <summary>
        /// The clipboard entry is cast straight to MemoryStream, so data of another type under this
        /// format name throws InvalidCastException. A missing entry returns early.
        /// </summary>
        private void pastepreset_Click(object sender, RoutedEventArgs e)
        {
            MemoryStream ms;
            ms = (MemoryStream)Clipboard.GetData("RCM28PRESETDATA");
            if (ms == null)
                return;


            

                PRESET p = new PRESET();
                // The byte count comes from the marshalled PRESET size. A shorter payload is
                // rejected before any setting changes, so a partial paste never happens.
                int s = Marshal.SizeOf(p);
                byte[] m = new byte[s];
                if (ms.Read(m, 0, s) < s)
                    return;
                // The bytes are copied into a temporary unmanaged block, turned back into a
                // PRESET, and the block is freed straight away.
                IntPtr ip = Marshal.AllocHGlobal(s);
                Marshal.Copy(m, 0, ip, s);
                p = (PRESET)(Marshal.PtrToStructure(ip, typeof(PRESET)));
                Marshal.FreeHGlobal(ip);
                globaldevicedata.presettitle = p.title;
                // Increasing StringBuilder.Length pads with NUL characters. The title "Main"
                // therefore becomes "Main" followed by 60 NULs, and a title longer than 64
                // characters is cut.
                globaldevicedata.sb.Length = 0;
                globaldevicedata.sb.Append(globaldevicedata.presettitle);
                globaldevicedata.sb.Length = 64;
                // Routing is pasted first, then each output-side part of the channel in turn. The
                // input-side ic data in the payload is not applied here.
                minirouting.Paste(ref p.routing);
                for (int j = 0; j < 1; j++)
                {
                    minichanneleq[j].PasteEQ(ref p.oc[j].channeleqb);
                    minioutputdelay[j].PasteDelay(ref p.oc[j].channelmdly);
                    minilinearrayeq[j].PasteEQ(ref p.oc[j].arrayeqb);
                    minilinearraydelay[j].PasteDelay(ref p.oc[j].arraymdly);
                    minixover[j].PasteXOver(ref p.oc[j].xov);
                    minidynamics[j].PasteDynamics(ref p.oc[j].dynamics);
                    minifir[j].PasteFir(ref p.oc[j].firparameter);
                    // The level and LED values are written into the shared device data before
                    // SetLevel and SetLeds run; SetLeds takes no argument.
                    globaldevicedata.level[j] = p.oc[j].level;
                    minimisc[j].SetLevel(globaldevicedata.level[j]);
                    globaldevicedata.configled[j] = p.oc[j].configleds;
                    minimisc[j].SetLeds();
                    minimisc[j].description = p.oc[j].description;
                    // Normalises the description: pad or cut it to 64 characters, then strip the
                    // NULs. For example, "Left" ends as "Left", and a 70-character text keeps its
                    // first 64 characters.
                    globaldevicedata.sb.Length = 0;
                    globaldevicedata.sb.Append(minimisc[j].description);
                    globaldevicedata.sb.Length = 64;
                    minimisc[j].description = globaldevicedata.sb.ToString().Replace("\0", "");
                    minimisc[j].descriptionlabel.Text = minimisc[j].description;
                }
          
        }

        private void copypreset_Click(object sender, RoutedEventArgs e)
        {
            // Collects the current state into a PRESET. Its array sizes must match what the
            // marshaller expects for each inline field, or StructureToPtr throws.
            PRESET p = new PRESET();
            p.title = globaldevicedata.presettitle;
            p.ic = new INPUTCHANNEL[1];
            for (int j=0;j< 1; j++)
            {
                // The master bank is allocated with 10 slots, but only the first 6 hold values and
                // nrofeq says 6; the other 4 stay at their defaults.
                p.ic[j].mastereqb.nrofeq = 6;
                p.ic[j].mastereqb.eqs = new DSP.EQPARAMETER[10];
                for (int k = 0; k < 6; k++)       
                    p.ic[j].mastereqb.eqs[k] = globaldevicedata.mastereqarray[j, k].eq;
                p.ic[j].mastermdly= globaldevicedata.masterdelay[j];
                // The graphic EQ fills all 31 bands, and the loop is bound by the array's own
                // length.
                p.ic[j].graphiceqb.nrofeq = 31;
                p.ic[j].graphiceqb.eqs = new DSP.EQPARAMETER[31];
                for (int k = 0; k < p.ic[j].graphiceqb.eqs.Length; k++)
                    p.ic[j].graphiceqb.eqs[k] = globaldevicedata.graphicseqarray[j, k].eq;
            }
            p.routing = new DSP.MROUTING[1];
            p.oc = new DSP.OUTPUTCHANNEL[1];
            for (int j=0;j < 1; j++)
            {
                p.routing[j] = globaldevicedata.routing[j];
                // The channel EQ copies 6 of its 10 slots. The line-array EQ below copies 5, with
                // nrofeq set to match.
                p.oc[j].channeleqb.eqbank.nrofeq = 6;
                p.oc[j].channeleqb.eqbank.eqs = new DSP.EQPARAMETER[10];
                for (int k = 0; k < 6; k++)
                    p.oc[j].channeleqb.eqbank.eqs[k] = globaldevicedata.channeleqarray[j, k].eq;
                p.oc[j].arrayeqb.eqbank.nrofeq = 5;
                p.oc[j].arrayeqb.eqbank.eqs = new DSP.EQPARAMETER[10];
                for (int k = 0; k < 5; k++) 
                    p.oc[j].arrayeqb.eqbank.eqs[k] = globaldevicedata.linearrayeqarray[j, k].eq;
                p.oc[j].channelmdly = globaldevicedata.outputdelay[j];
                p.oc[j].arraymdly = globaldevicedata.linearraydelay[j];
                p.oc[j].xov = globaldevicedata.xoverarray[j].xoverex;
                p.oc[j].dynamics = globaldevicedata.dynamicsarray[j];
                p.oc[j].firparameter = globaldevicedata.firparameter[j];
                p.oc[j].level = globaldevicedata.level[j];
                // The description comes from the misc preview control, not from the device data,
                // so UserControl_Loaded must already have filled minimisc[0].
                p.oc[j].description = minimisc[j].description;
                p.oc[j].configleds = globaldevicedata.configled[j];
            }
            // Serialises the struct: marshal it into an unmanaged block, copy that block into a
            // byte array, write the array into a MemoryStream and put the stream on the clipboard
            // under the custom format name. The finally block frees the unmanaged memory even when
            // marshalling throws.
            int s = Marshal.SizeOf(p);
            byte[] m = new byte[s];
            MemoryStream ms = new MemoryStream(s);
            IntPtr ip = Marshal.AllocHGlobal(s);
            try
            {
                // fDeleteOld is false here, so the runtime does not free anything in the block
                // before writing. The block was just allocated by AllocHGlobal and holds no prior content.
                Marshal.StructureToPtr(p, ip, false);
                Marshal.Copy(ip, m, 0, s);
                ms.Write(m, 0, s);
                Clipboard.SetData("RCM28PRESETDATA", ms);
            }
            finally
            {
                Marshal.FreeHGlobal(ip);
            }
        }

        /// <summary>
        /// The sender must be a Button with a numeric Tag; then a LoadPresetSelection is
        /// constructed.
        /// </summary>
        private void assign_Click(object sender, RoutedEventArgs e)
        {
            int index = int.Parse((sender as Button).Tag.ToString());
            new LoadPresetSelection();
        }

        /// <summary>
        /// Sends INITIALPRESET with the literal name NONE plus an explicit NUL, using the same path
        /// as InitialPreset. The Tag must still parse as an integer.
        /// </summary>
        private void unassign_Click(object sender, RoutedEventArgs e)
        {
            int tag = int.Parse((sender as Button).Tag.ToString());
            string p = "NONE" + '\0';
 
            if (globaldevicedata.hdev != 0)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.INITIALPRESET, 0, 0, p);
            }
        }

        

    }
}
