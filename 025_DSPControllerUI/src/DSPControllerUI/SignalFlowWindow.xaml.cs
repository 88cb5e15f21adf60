using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Shapes;
using System.Windows.Media;
using System.Windows.Interop;
using System.Runtime.InteropServices;
using System.IO;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for SignalFlowWindow.xaml
    /// </summary>
    public partial class SignalFlowWindow : UserControl
    {
        public DEVICE globaldevicedata;

        public static RoutedCommand CopyPresetCommand = new System.Windows.Input.RoutedCommand("CopyPresetCommand", typeof(SignalFlowWindow));
        public static RoutedCommand PastePresetCommand = new System.Windows.Input.RoutedCommand("PastePresetCommand", typeof(SignalFlowWindow));

        public MiniEQControl[] minimastereq = new MiniEQControl[2];
        public MiniDelayControl[] minimasterdelay = new MiniDelayControl[2];
        public MiniEQControl[] minichanneleq = new MiniEQControl[2];
        public MiniDelayControl[] minioutputdelay = new MiniDelayControl[2];
        public MiniEQControl[] minilinearrayeq = new MiniEQControl[2];
        public MiniDelayControl[] minilinearraydelay = new MiniDelayControl[2];
        public MiniFirControl[] minifir = new MiniFirControl[2];
        public MiniXOverControl[] minixover = new MiniXOverControl[2];
        public MiniMiscControl[] minimisc = new MiniMiscControl[2];
        public MiniDynamicsControl[] minidynamics = new MiniDynamicsControl[2];
        private bool enable_events;

        private Rectangle r;
        private VisualBrush vb;
        private ToolTip tt;

        [DllImport("RCM28RemoteAmpsUI", EntryPoint = "fnPtrCommand")]
        private static extern int fnPtrCommand(Int64 h, CMD cmd, int c, int idx, string s);

        [DllImport("RCM28RemoteAmpsUI", EntryPoint = "fnPtrCommand")]
        private static extern int fnPtrCommand(Int64 h, CMD cmd, int c, int idx, IntPtr ptr);

        [DllImport("RCM28RemoteAmpsUI", EntryPoint = "fnPtrCommand")]
        private static extern int fnPtrCommand(Int64 h, CMD cmd, int c, int idx, ref bool b);

        /// <summary>
        /// Builds the shared preview tooltip once: a grid holding one rectangle, with no margin or
        /// padding so the rectangle fills the tooltip. The rectangle is sized when a tooltip opens.
        /// </summary>
        private void CreatePreviewTooltip()
        {
            this.vb = new VisualBrush();
            this.vb.AutoLayoutContent = true;
            Grid g = new Grid();
            this.r = new Rectangle();
            g.Children.Add(this.r);
            this.tt = new ToolTip();
            this.tt.Margin = new Thickness(0);
            this.tt.Padding = new Thickness(0);
            this.tt.Content = g;
        }

        public SignalFlowWindow()
        {
            InitializeComponent();
            CreatePreviewTooltip();
        }



        /// <summary>
        /// Does nothing unless globaldevicedata was set before the control loaded. In that case the
        /// per-channel arrays stay empty, and the paste and copy handlers that index them need them
        /// filled.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            if (globaldevicedata != null)
            {

                // Index 0 is the first channel (Tag "0" in XAML) and index 1 the second, matching
                // the channel index the preview handlers parse from Tag.
                minimastereq[0] = minimastereq1;
                minimastereq[1] = minimastereq2;

                minimasterdelay[0] = minimasterdelay1;
                minimasterdelay[1] = minimasterdelay2;

                minichanneleq[0] = minichanneleq1;
                minichanneleq[1] = minichanneleq2;

                minioutputdelay[0] = minioutputdelay1;
                minioutputdelay[1] = minioutputdelay2;

                minilinearrayeq[0] = minilinearrayeq1;
                minilinearrayeq[1] = minilinearrayeq2;

                minilinearraydelay[0] = minilinearraydelay1;
                minilinearraydelay[1] = minilinearraydelay2;

                minifir[0] = minifir1;
                minifir[1] = minifir2;

                minixover[0] = minixover1;
                minixover[1] = minixover2;

                minimisc[0] = minimisc1;
                minimisc[1] = minimisc2;

                minidynamics[0] = minidynamics1;
                minidynamics[1] = minidynamics2;

                // Every preview shares the same device object, so an edit made through one is
                // visible to all of them and to this panel.
                minimastereq1.globaldevicedata =
                minimastereq2.globaldevicedata =
                minimasterdelay1.globaldevicedata =
                minimasterdelay2.globaldevicedata =
                minichanneleq1.globaldevicedata = minichanneleq2.globaldevicedata = globaldevicedata;

                minilinearrayeq1.globaldevicedata =
                minilinearrayeq2.globaldevicedata = globaldevicedata;

                minioutputdelay1.globaldevicedata =
                minioutputdelay2.globaldevicedata = globaldevicedata;

                minilinearraydelay1.globaldevicedata =
                minilinearraydelay2.globaldevicedata = globaldevicedata;

                minixover1.globaldevicedata = minixover2.globaldevicedata = globaldevicedata;

                minifir1.globaldevicedata = minifir2.globaldevicedata = globaldevicedata;

                minidynamics1.globaldevicedata = minidynamics2.globaldevicedata = globaldevicedata;


                minixover1.globaldevicedata =
                minixover2.globaldevicedata =
                minimisc1.globaldevicedata =
                minimisc2.globaldevicedata =
                minirouting.globaldevicedata = globaldevicedata;

                // Set only after the arrays and device references are in place, so handlers gated
                // on it see a fully wired panel.
                enable_events = true;

                bool sidechainlimiteractive = false;

                // An hdev of 0 means no open device handle. Every native call here is skipped in
                // that case.
                if (globaldevicedata.hdev != 0)
                {
                    fnPtrCommand(globaldevicedata.hdev,
                        CMD.SIDECHAIN_LIMITER_ACTIVE,
                        0,
                        0,
                        ref sidechainlimiteractive);
                    this.showSideChainLimiterMessage(sidechainlimiteractive);
                }

            }
        }
        /// <summary>
        /// Byte image of a whole preset, used as the clipboard format. Sequential layout, ANSI
        /// strings and 4-byte packing fix the byte size and offsets. Copy and paste must use this
        /// same definition, or the bytes will not map back to the same fields.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi, Pack = 4)]
        private struct PRESET
        {
            public Int32 config;
            /// <summary>
            /// Marshalled as a fixed 30-byte ANSI buffer that includes its terminator, so at most
            /// 29 characters of the title are carried.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 30)]
            public string title;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
            public INPUTCHANNEL[] ic;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
            public DSP.MROUTING[] routing;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
            public DSP.OUTPUTCHANNEL[] oc;
        }

        public struct INPUTCHANNEL
        {
            public DSP.EQSETTING mastereqb;
            public DSP.GRAPHICEQBANK graphiceqb;
            public DSP.MDELAY mastermdly;
        }
        /// <summary>
        /// Bit positions within the device state flag word, passed to BIT.getonebit.
        /// </summary>
        enum STFLAG
        {
            STFLG_AMP_DV_OWNER_PW = 20,
            STFLG_AMP_DV_OWNER_ID = 21,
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



        /// <summary>
        /// Updates the text box and the device copy together, so an Escape or a focus loss restores
        /// this value.
        /// </summary>
        public void SetPresetTitle(string v)
        {
            presettitle.Text = globaldevicedata.presettitle = v;
        }

        /// <summary>
        /// Indices 0 to 29 are user presets shown as U01 to U30, and 30 upwards are factory presets
        /// shown as F01 and up. For example, 0 gives "U01", 29 gives "U30" and 30 gives "F01".
        /// </summary>
        public void SetLoadedPreset(string v)
        {
            if (globaldevicedata.devicesetting.loadedpreset >= 30)
            {
                loadedpreset.Content = "F" +
                    (globaldevicedata.devicesetting.loadedpreset + 1 - 30).ToString("D2");

                // Factory presets can never be stored over, so Store is disabled whatever the
                // ownership state.
                savepreset.IsEnabled = false;
            }
            else
            {
                loadedpreset.Content = "U" +
                    (globaldevicedata.devicesetting.loadedpreset + 1).ToString("D2");

                // Store is enabled for a user preset only when the owner-ID bit is set or the
                // device is offline (online == 0).
                if ((BIT.getonebit(ref globaldevicedata.supermeter_reading.device.stateflag,
                    (byte)STFLAG.STFLG_AMP_DV_OWNER_ID)) || globaldevicedata.supervision.online == 0)
                {
                    savepreset.IsEnabled = true;
                }
                else
                {
                    savepreset.IsEnabled = false;
                }
            }
            // A negative startup index means none is assigned and is shown as "-".
            if (globaldevicedata.devicesetting.initialpreset >= 30)
            {
                initialpreset.Content = "F" +
                    (globaldevicedata.devicesetting.initialpreset + 1 - 30).ToString("D2");
            }
            else if (globaldevicedata.devicesetting.initialpreset >= 0)
            {
                initialpreset.Content = "U" +
                    (globaldevicedata.devicesetting.initialpreset + 1).ToString("D2");
            }
            else
            {
                initialpreset.Content = "-";
            }
        }

        /// <summary>
        /// Clears enable_events while the box is set from code, so handlers gated on it can tell
        /// this apart from a user click. Events are always re-enabled afterwards.
        /// </summary>
        public void DirtyFlag(bool v)
        {
            enable_events = false;
            dirtyflag.IsChecked = v;
            enable_events = true;
        }

        /// <summary>
        /// Reconciles button enablement with the owner-ID bit and the online state. It is meant to
        /// be called repeatedly.
        /// </summary>
        public void SetStateFlags()
        {

            // The XOR is true only when the wanted state and the current enabled state differ, so
            // IsEnabled is written only on a change.
            if ((BIT.getonebit(ref globaldevicedata.supermeter_reading.device.stateflag,
                    (byte)STFLAG.STFLG_AMP_DV_OWNER_ID) || globaldevicedata.supervision.online == 0) ^ storetopreset.IsEnabled)
            {

                storetopreset.IsEnabled =
                    (BIT.getonebit(ref globaldevicedata.supermeter_reading.device.stateflag,
                    (byte)STFLAG.STFLG_AMP_DV_OWNER_ID)) || globaldevicedata.supervision.online == 0;

            }

            if (!(storetopreset.IsEnabled))
            {
                savepreset.IsEnabled = false;
            }
            else
            {
                // Store is re-enabled only for user presets. The "U"/"F" prefix written by
                // SetLoadedPreset is the test for this.
                if (loadedpreset.Content.ToString().StartsWith("U"))
                {
                    savepreset.IsEnabled = true;
                }
            }

            // Protect is enabled exactly when the device is online. The XOR again limits the write
            // to actual changes.
            if (globaldevicedata.supervision.online == 0 ^
                (!protectpreset.IsEnabled))
            {
                protectpreset.IsEnabled = !(globaldevicedata.supervision.online == 0);
            }
        }

        private void mastereq_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
            // The preview rectangle is a third of this panel's current size in each direction.
            this.r.Height = this.ActualHeight / 3;
            this.r.Width = this.ActualWidth / 3;
        }

        private void mastereq_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            globaldevicedata.mainwindow.mastereqbtn.IsChecked = true;
        }

        private void masterdelay_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
        }

        private void masterdelay_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            globaldevicedata.mainwindow.masterdelaybtn.IsChecked = true;
        }

        private void graphiceq_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
        }

        private void channeleq_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
        }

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
        /// Tag holds "0" or "1" as the channel index. int.Parse throws if a preview is declared
        /// without a numeric Tag.
        /// </summary>
        private void minimastereq_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniEQControl m = sender as MiniEQControl;

            int ch = int.Parse(m.Tag.ToString());

            globaldevicedata.mainwindow.mastereqbtn.IsChecked = true;
            // Records which editor is open by the button's name before the panel hides itself.
            globaldevicedata.mainwindow.dspdialog =
                globaldevicedata.mainwindow.mastereqbtn.Name;
            // The panel hides before the editor is shown, so the editor takes its place.
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowMasterEQDialog(ch);
        }

        private void minilinearrayeq_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniEQControl a = sender as MiniEQControl;

            int ch = int.Parse(a.Tag.ToString());

            globaldevicedata.mainwindow.linearrayeqbtn.IsChecked = true;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowArrayEQDialog(ch);
        }

        private void minichanneleq_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniEQControl a = sender as MiniEQControl;

            int ch = int.Parse(a.Tag.ToString());

            globaldevicedata.mainwindow.channeleqbtn.IsChecked = true;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowSpeakerEQDialog(ch);
        }

        /// <summary>
        /// The delay editors take no channel argument, so the parsed channel is not passed on.
        /// </summary>
        private void minimasterdelay_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniDelayControl a = sender as MiniDelayControl;

            int ch = int.Parse(a.Tag.ToString());

            globaldevicedata.mainwindow.masterdelaybtn.IsChecked = true;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowMasterDelayDialog();

        }

        private void minilinearraydelay_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniDelayControl a = sender as MiniDelayControl;

            int ch = int.Parse(a.Tag.ToString());

            globaldevicedata.mainwindow.linearraydelaybtn.IsChecked = true;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowArrayDelayDialog();
        }

        private void minioutputdelay_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniDelayControl a = sender as MiniDelayControl;

            int ch = int.Parse(a.Tag.ToString());
            globaldevicedata.mainwindow.outputdelaybtn.IsChecked = true;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowSpeakerDelayDialog();
        }

        private void minixover_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniXOverControl a = sender as MiniXOverControl;

            int ch = int.Parse(a.Tag.ToString());

            globaldevicedata.mainwindow.xoverbtn.IsChecked = true;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowXOverDialog(ch);
        }

        private void minifir_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniFirControl a = sender as MiniFirControl;

            int ch = int.Parse(a.Tag.ToString());
            globaldevicedata.mainwindow.firbtn.IsChecked = true;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowFIRDialog(ch);
        }

        private void minidynamics_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniDynamicsControl a = sender as MiniDynamicsControl;

            int ch = int.Parse(a.Tag.ToString());
            globaldevicedata.mainwindow.dynamicsbtn.IsChecked = true;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowDynamicsDialog(ch);
        }

        /// <summary>
        /// Asks for confirmation first because a recall overwrites unstored edits and can drive the
        /// connected loudspeakers with an unsuitable program. The default answer is No.
        /// </summary>
        private void LoadPreset(LoadPresetSelection sender, string p, ref Label l, int tag)
        {
            if (MessageBox.Show("Be aware that loading a program that does not fit to the connected loudspeakers may damage them!\n" +
                "Also be aware that the actual data will be lost if they have not been stored, yet!\n\n" +
                "Are you sure you want to proceed?", "Preset Recall",
                MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) == MessageBoxResult.Yes)
            {

                // The native command reads the preset name as a NUL-terminated string, so a
                // terminator is appended explicitly. The same applies to every name sent below.
                p +=
"\0";
                if (globaldevicedata.hdev != 0)
                {


                    int error;
                    error = fnPtrCommand(globaldevicedata.hdev,
                        CMD.LOADPRESET,
                        0,
                        0,
                        p);
                }
            }

        }

        /// <summary>
        /// Unlike recall, storing asks no confirmation here.
        /// </summary>
        private void SavePreset(LoadPresetSelection sender, string p, ref Label l, int tag)
        {
            p +=
"\0";
            if (globaldevicedata.hdev != 0)
            {

                int error;
                error = fnPtrCommand(globaldevicedata.hdev,
                    CMD.SAVEPRESET,
                    0,
                    0,
                    p);
            }
        }

        private void InitialPreset(LoadPresetSelection sender, string p, ref Label l, int tag)
        {
            p +=
"\0";
            if (globaldevicedata.hdev != 0)
            {

                int error;
                error = fnPtrCommand(globaldevicedata.hdev,
                    CMD.INITIALPRESET,
                    0,
                    0,
                    p);
            }
        }

        /// <summary>
        /// Stores back to the preset currently shown, using its "Unn"/"Fnn" label as the name.
        /// </summary>
        private void store_Click(object sender, RoutedEventArgs e)
        {
            string preset = loadedpreset.Content.ToString() +
"\0";
            if (globaldevicedata.hdev != 0)
            {

                int error;
                error = fnPtrCommand(globaldevicedata.hdev,
                    CMD.SAVEPRESET,
                    0,
                    0,
                    preset);
            }
        }

        /// <summary>
        /// Tag "0" opens the dialog as recall and any other value as store. The U/F preselection
        /// follows the loaded preset, then each mode overrides it.
        /// </summary>
        private void storeas_recall_Click(object sender, RoutedEventArgs e)
        {
            int cmd =
                int.Parse((sender as Button).Tag.ToString());

            LoadPresetSelection dlg = new LoadPresetSelection();
            if (loadedpreset.Content.ToString()[0] == 'U')
            {
                dlg.u.IsChecked = true;
                dlg.f.IsChecked = false;
            }
            else
            {
                dlg.u.IsChecked = false;
                dlg.f.IsChecked = true;
            }
            dlg.Owner = globaldevicedata.mainwindow;
            dlg.globaldevicedata = globaldevicedata;
            dlg.ShowInTaskbar = false;
            if (cmd == 0)
            {
                dlg.Title = "Recall Preset ...";
                dlg.Preset = new LoadPresetSelection.DelegateFunction(LoadPreset);
                dlg.f.IsChecked = true;
                dlg.SetButtons(0);
                dlg.f.Visibility = dlg.u.Visibility = System.Windows.Visibility.Visible;
                dlg.l.Visibility = System.Windows.Visibility.Hidden;
            }
            else
            {
                dlg.Title = "Store Preset ...";
                dlg.Preset = new LoadPresetSelection.DelegateFunction(SavePreset);
                dlg.u.IsChecked = true;
                dlg.SetButtons(1);
                // In store mode the U/F choice is hidden and only the user list is shown, unless
                // the left Windows key is held when the dialog opens.
                if ((Keyboard.GetKeyStates(Key.LWin) & KeyStates.Down) == 0)
                {
                    dlg.f.Visibility = dlg.u.Visibility = System.Windows.Visibility.Hidden;
                    dlg.l.Visibility = System.Windows.Visibility.Visible;
                }
            }

            // Opens the dialog 50 px right of and below the pointer, in screen coordinates derived
            // from the owner window's position.
            System.Windows.Point p = Mouse.GetPosition(dlg.Owner);
            dlg.Left = p.X + dlg.Owner.Left + 50;
            dlg.Top = p.Y + dlg.Owner.Top + 50;
            // Shares the owner's resources so the dialog gets the same styles.
            dlg.Resources = dlg.Owner.Resources;
            dlg.ShowDialog();
        }

        /// <summary>
        /// Commas are swallowed and never reach the title. Return or Tab commits the title to the
        /// device, and Escape reverts to the last committed text.
        /// </summary>
        private void presettitle_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.OemComma)
            {
                e.Handled = true;
            }
            else if (e.Key == Key.Return ||
                e.Key == Key.Tab)
            {
                e.Handled = true;
                globaldevicedata.presettitle = presettitle.Text;
                if (globaldevicedata.hdev != 0)
                {

                    int error;
                    error = fnPtrCommand(globaldevicedata.hdev,
                        CMD.PRESETTITLE,
                        0,
                        0,
                        globaldevicedata.presettitle);
                }
            }
            else if (e.Key == Key.Escape)
            {
                e.Handled = true;
                presettitle.Text = globaldevicedata.presettitle;
            }
        }

        /// <summary>
        /// Any text not committed with Return or Tab is discarded when focus leaves the box.
        /// </summary>
        private void presettitle_LostFocus(object sender, RoutedEventArgs e)
        {
            presettitle.Text = globaldevicedata.presettitle;
        }

        private void UserControl_LoadPresetSelectionParameter(object sender, RoutedEventArgs e)
        {
            LoadPresetEventArgs args = e as LoadPresetEventArgs;

            loadedpreset.Content = args.loadpreset;
        }

        /// <summary>
        /// The native side runs the whole file import or export. Nothing is passed in, hence
        /// IntPtr.Zero.
        /// </summary>
        private void importpreset_Click(object sender, RoutedEventArgs e)
        {
            if (globaldevicedata.hdev != 0)
            {

                fnPtrCommand(globaldevicedata.hdev,
                    CMD.IMPORTPRESET,
                    0,
                    0,
                    IntPtr.Zero);
            }
        }

        private void exportpreset_Click(object sender, RoutedEventArgs e)
        {
            if (globaldevicedata.hdev != 0)
            {

                fnPtrCommand(globaldevicedata.hdev,
                    CMD.EXPORTPRESET,
                    0,
                    0,
                    IntPtr.Zero);
            }
        }

        public void CopyPresetCommandPreviewCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
        }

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
        /// Paste is offered only while the clipboard holds data under the same format name that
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
        /// Rebuilds a PRESET from the clipboard bytes, then pushes each part into its preview
        /// control. The read length is the current struct size, so the copied data must come from
        /// the same layout.
        /// </summary>
        private void pastepreset_Click(object sender, RoutedEventArgs e)
        {
            MemoryStream ms = (MemoryStream)Clipboard.GetData("RCM28PRESETDATA");
            if (ms == null)
                return;
            PRESET pr = new PRESET();
            int size = Marshal.SizeOf(pr);
            byte[] arr = new byte[size];
            if (ms.Read(arr, 0, size) < size)
                return;

            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.Copy(arr, 0, ptr, size);

            pr = (PRESET)Marshal.PtrToStructure(ptr, typeof(PRESET));
            Marshal.FreeHGlobal(ptr);

            this.globaldevicedata.presettitle = pr.title;
            // Truncates to 64 characters and drops NUL padding. SetLength pads with '\0' and
            // Replace then removes them, so "Main" comes back as "Main".
            this.globaldevicedata.sb.Length = 0;
            this.globaldevicedata.sb.Append(this.globaldevicedata.presettitle);
            this.globaldevicedata.sb.Length = 64;
            presettitle.Text = this.globaldevicedata.presettitle =
                this.globaldevicedata.sb.ToString().Replace("\0", "");

            // Input stages are pasted first, then routing, then the per-output stages. The graphic
            // EQ bank is carried in the data but not pasted.
            for (int i = 0; i < 2; i++)
            {
                this.minimastereq[i].PasteEQ(ref pr.ic[i].mastereqb);
                this.minimasterdelay[i].PasteDelay(ref pr.ic[i].mastermdly);
            }

            minirouting.Paste(ref pr.routing);

            for (int i = 0; i < 2; i++)
            {
                this.minichanneleq[i].PasteEQ(ref pr.oc[i].channeleqb);
                this.minioutputdelay[i].PasteDelay(ref pr.oc[i].channelmdly);

                this.minilinearrayeq[i].PasteEQ(ref pr.oc[i].arrayeqb);
                this.minilinearraydelay[i].PasteDelay(ref pr.oc[i].arraymdly);

                this.minixover[i].PasteXOver(ref pr.oc[i].xov);

                this.minidynamics[i].PasteDynamics(ref pr.oc[i].dynamics);

                this.minifir[i].PasteFir(ref pr.oc[i].firparameter);

                // Level and config LEDs are written to the device data before the misc preview is
                // told to refresh from it.
                this.globaldevicedata.level[i] = pr.oc[i].level;
                this.minimisc[i].SetLevel(this.globaldevicedata.level[i]);

                this.globaldevicedata.configled[i] = pr.oc[i].configleds;
                this.minimisc[i].SetLeds();

                this.minimisc[i].description = pr.oc[i].description;

                // The output description is normalised the same way as the title, to at most 64
                // characters with NULs removed.
                this.globaldevicedata.sb.Length = 0;
                this.globaldevicedata.sb.Append(this.minimisc[i].description);
                this.globaldevicedata.sb.Length = 64;
                this.minimisc[i].description =
                    this.globaldevicedata.sb.ToString().Replace("\0", "");

                this.minimisc[i].descriptionlabel.Text = this.minimisc[i].description;
            }
        }

        /// <summary>
        /// Serialises the current settings into a PRESET and places its raw bytes on the clipboard
        /// under a private format name.
        /// </summary>
        private void copypreset_Click(object sender, RoutedEventArgs e)
        {
            PRESET pr = new PRESET();


            pr.title = this.globaldevicedata.presettitle;


            pr.ic = new INPUTCHANNEL[2];
            for (int ch = 0; ch < 2; ch++)
            {
                // Only the first 6 master EQ bands are filled. The remaining entries of the
                // 10-slot array keep default values.
                pr.ic[ch].mastereqb.eqbank.nrofeq = 6;
                pr.ic[ch].mastereqb.eqbank.eqs = new DSP.EQPARAMETER[10];
                for (int i = 0; i < 6; i++)
                {
                    pr.ic[ch].mastereqb.eqbank.eqs[i] =
                        this.globaldevicedata.mastereqarray[ch, i].eq;
                }
                pr.ic[ch].mastermdly = this.globaldevicedata.masterdelay[ch];

                // The graphic EQ carries all 31 bands.
                pr.ic[ch].graphiceqb.nrofeq = 31;
                pr.ic[ch].graphiceqb.eqs = new DSP.EQPARAMETER[31];
                for (int i = 0; i < 31; i++)
                {
                    pr.ic[ch].graphiceqb.eqs[i] =
                        this.globaldevicedata.graphicseqarray[ch, i].eq;
                }
            }

            pr.routing = new DSP.MROUTING[2];
            pr.oc = new DSP.OUTPUTCHANNEL[2];
            for (int ch = 0; ch < 2; ch++)
            {
                pr.routing[ch] = this.globaldevicedata.routing[ch];

                pr.oc[ch].channeleqb.eqbank.nrofeq = 6;
                pr.oc[ch].channeleqb.eqbank.eqs = new DSP.EQPARAMETER[10];
                for (int i = 0; i < 6; i++)
                {
                    pr.oc[ch].channeleqb.eqbank.eqs[i] =
                        this.globaldevicedata.channeleqarray[ch, i].eq;
                }


                // The line-array EQ fills 5 of its 10 slots.
                pr.oc[ch].arrayeqb.eqbank.nrofeq = 5;
                pr.oc[ch].arrayeqb.eqbank.eqs = new DSP.EQPARAMETER[10];
                for (int i = 0; i < 5; i++)
                {
                    pr.oc[ch].arrayeqb.eqbank.eqs[i] =
                        this.globaldevicedata.linearrayeqarray[ch, i].eq;
                }

                pr.oc[ch].channelmdly = this.globaldevicedata.outputdelay[ch];
                pr.oc[ch].arraymdly = this.globaldevicedata.linearraydelay[ch];

                pr.oc[ch].xov = this.globaldevicedata.xoverarray[ch].xoverex;
                pr.oc[ch].dynamics = this.globaldevicedata.dynamicsarray[ch];
                pr.oc[ch].firparameter = this.globaldevicedata.firparameter[ch];

                pr.oc[ch].level = this.globaldevicedata.level[ch];
                pr.oc[ch].description = this.minimisc[ch].description;
                pr.oc[ch].configleds = this.globaldevicedata.configled[ch];
            }

            // The struct is marshalled to unmanaged memory, copied into a byte array and wrapped
            // in a stream, which becomes the clipboard payload.
            int size = Marshal.SizeOf(pr);
            byte[] arr = new byte[size];
            MemoryStream ms = new MemoryStream(size);
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(pr, ptr, false);
            Marshal.Copy(ptr, arr, 0, size);
            // Frees the unmanaged buffer once its bytes have been copied out. The clipboard holds
            // only the managed stream.
            Marshal.FreeHGlobal(ptr);

            ms.Write(arr, 0, size);
            Clipboard.SetData("RCM28PRESETDATA", ms);
        }

        /// <summary>
        /// Same dialog as recall and store, but the choice is sent as the startup preset. Tag is
        /// parsed but not used.
        /// </summary>
        private void assign_Click(object sender, RoutedEventArgs e)
        {
            int cmd = int.Parse((sender as Button).Tag.ToString());

            LoadPresetSelection dlg = new LoadPresetSelection();
            if (loadedpreset.Content.ToString()[0] == 'U')
            {
                dlg.u.IsChecked = true;
                dlg.f.IsChecked = false;
            }
            else
            {
                dlg.u.IsChecked = false;
                dlg.f.IsChecked = true;
            }

            dlg.Owner = globaldevicedata.mainwindow;
            dlg.globaldevicedata = globaldevicedata;
            dlg.ShowInTaskbar = false;
            dlg.Title = "Set Initial Preset ...";
            dlg.Preset = new LoadPresetSelection.DelegateFunction(InitialPreset);
            dlg.f.IsChecked = true;
            dlg.SetButtons(0);

            System.Windows.Point p = Mouse.GetPosition(dlg.Owner);
            dlg.Left = p.X + dlg.Owner.Left + 50;
            dlg.Top = p.Y + dlg.Owner.Top + 50;
            dlg.Resources = dlg.Owner.Resources;
            dlg.ShowDialog();
        }
        private void unassign_Click(object sender, RoutedEventArgs e)
        {
            int cmd = int.Parse((sender as Button).Tag.ToString());

            // "NONE" is the name the native command takes to clear the startup preset.
            string preset = "NONE\0";
            if (globaldevicedata.hdev != 0)
            {

                int error;
                error = fnPtrCommand(globaldevicedata.hdev,
                    CMD.INITIALPRESET,
                    0,
                    0,
                    preset);
            }
        }


        private void protect_Click(object sender, RoutedEventArgs e)
        {

            ProtectUserpresetDialog dlg = new ProtectUserpresetDialog();

            dlg.Owner = globaldevicedata.mainwindow;
            dlg.globaldevicedata = globaldevicedata;
            dlg.ShowInTaskbar = false;
            // The dialog's timer is started before the modal ShowDialog call.
            dlg.StartTimer();

            dlg.Resources = dlg.Owner.Resources;
            dlg.ShowDialog();
        }
    }
}
