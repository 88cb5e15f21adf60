/*
 * Hosts the signal-flow view of the controller: a row of mini controls, one per processing block,
 * plus preset recall, store, import and export. When the view loads with a device object, it hands
 * that object to each mini control. It then asks the device library, through the shared mr request
 * record, for the numeric IDs of named preset functions; LoadPreset and SavePreset later send a
 * preset name under those IDs. Clicking a block checks the matching button in the main window, and
 * a preview click on a mini control also hides this view and opens that block's dialog. OnTimer
 * fans the periodic tick out to the mini controls.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;
using System.Runtime.InteropServices;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for SignalFlowWindow.xaml
    /// </summary>
    public partial class SignalFlowWindow : UserControl
    {
        /// <summary>
        /// Native entry points in DeviceLibrary; h is the device handle, which the import and
        /// export handlers pass in from globaldevicedata.hdev.
        /// </summary>
        [DllImport("DeviceLibrary", EntryPoint = "LoadSpeakersettings")]
        private extern static int LoadSpeakersettings(System.Int64 h, Int32 chan);
        [DllImport("DeviceLibrary", EntryPoint = "ImportPreset")]
        private extern static int ImportPreset(System.Int64 h);
        [DllImport("DeviceLibrary", EntryPoint = "ExportPreset")]
        private extern static int ExportPreset(System.Int64 h);
        
      
        /// <summary>
        /// Commands bound to the handlers at the end of the class; paste is enabled only when the
        /// clipboard holds the preset data format.
        /// </summary>
        public static RoutedCommand CopyPresetCommand = new RoutedCommand("CopyPresetCommand", typeof(SignalFlowWindow));
        public static RoutedCommand PastePresetCommand = new RoutedCommand("PastePresetCommand", typeof(SignalFlowWindow));

        // DSP params
        public struct INPUTCHANNEL
        {
            /// <summary>
            /// PRESET.ic holds two of these, one per input, matching the two-slot input-side mini
            /// control arrays.
            /// </summary>
            public DSP.EQBANK mastereqb;        // Input channel Master EQ
            public DSP.GRAPHICEQBANK graphiceqb;        // Input channel Master Graphic EQ Side info only
            public DSP.MDELAY mastermdly;       // Input channel Master Delay Side info only
        }

        /// <summary>
        /// Pack = 4 with ANSI strings. The title keeps at most 29 characters plus its null in 30
        /// bytes, and the channel arrays are inline blocks of two inputs, one routing entry and one
        /// output.
        /// </summary>
        [StructLayoutAttribute(LayoutKind.Sequential, Pack = 4, CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
        struct PRESET
        {
            public Int32 config;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 30)]
            public string title;
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = (2))]
            public INPUTCHANNEL[] ic;           // Input channels
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = (1))]
            public DSP.MROUTING[] routing;                  // Main routing
            [MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst = (1))]
            public DSP.OUTPUTCHANNEL[] oc;      // Output channels
        }
        /// <summary>
        /// Shared device state. It must be set before the control loads, because Loaded does all of
        /// its wiring only when this is non-null.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Set true only at the end of Loaded, after every function ID has been fetched.
        /// </summary>
        bool enable_events = false;
        /// <summary>
        /// Called once from the constructor. Builds a tooltip with zero margin and padding whose
        /// content is a grid holding one rectangle, plus a VisualBrush that lays out its content
        /// automatically; all three are kept in r, vb and tt.
        /// </summary>
        private void CreatePreviewTooltip()
        {
            vb = new VisualBrush();
            vb.AutoLayoutContent = true;

            Grid g = new Grid();

            r = new System.Windows.Shapes.Rectangle();

            g.Children.Add(r);

            tt = new ToolTip();
            tt.Margin = new Thickness(0);
            tt.Padding = new Thickness(0);
            tt.Content = g;
        }
        System.Windows.Shapes.Rectangle r;
        VisualBrush vb;
        ToolTip tt;

        int presetconfiguration = 0;
        /// <summary>
        /// Function IDs read back from the device library in Loaded. A value of 0 means the ID was
        /// not looked up, and LoadPreset and SavePreset do nothing while their ID is 0.
        /// </summary>
        int loadpresetid = 0;
        int savepresetid = 0;
        int dirtyflagid = 0;
        int fulleditid = 0;
        int fulleditflag = 0;
        int configid;

        /// <summary>
        /// Input-side blocks get two slots, one per input, matching PRESET.ic; output-side blocks
        /// get one, matching PRESET.oc. Loaded fills only the output-side slots, each with the
        /// control declared in XAML.
        /// </summary>
        public MiniEQControl[] minimastereq = new MiniEQControl[2];
        public MiniGraphicEQControl[] minigraphiceq = new MiniGraphicEQControl[2];
        public MiniDelayControl[] minimasterdelay = new MiniDelayControl[2];
        public MiniEQControl[] minichanneleq = new MiniEQControl[1];
        public MiniDelayControl[] minichanneldelay = new MiniDelayControl[1];
        public MiniEQControl[] minilinearrayeq = new MiniEQControl[1];
        public MiniDelayControl[] minilinearraydelay = new MiniDelayControl[1];
        public MiniFirControl[] minifir = new MiniFirControl[1];
        public MiniXOverControl[] minixover = new MiniXOverControl[1];
        public MiniMiscControl[] minimisc = new MiniMiscControl[1];
        public MiniDynamicsControl[] minidynamics = new MiniDynamicsControl[1];

        
        /// <summary>
        /// Builds the XAML tree first so the named mini controls exist, then creates the tooltip
        /// parts.
        /// </summary>
        public SignalFlowWindow()
        {
            InitializeComponent();
            CreatePreviewTooltip();
        }      
       
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Without a device object nothing is wired, and every function ID stays 0.
            if (globaldevicedata != null)
            {
                minichanneleq[0] = minichanneleq1;
                minichanneldelay[0] = minichanneldelay1;
                minilinearrayeq[0] = minilinearrayeq1;
                minilinearraydelay[0] = minilinearraydelay1;

                minifir[0] = minifir1;
                minixover[0] = minixover1;
                minimisc[0] = minimisc1;
                minidynamics[0] = minidynamics1;

                // Every mini control, routing included, gets the same device object, so they all
                // share its handle and its mr request record.
                minichanneleq1.globaldevicedata = globaldevicedata;
                minilinearrayeq1.globaldevicedata = globaldevicedata;
                minichanneldelay1.globaldevicedata = globaldevicedata;
                minilinearraydelay1.globaldevicedata = globaldevicedata;
                minixover1.globaldevicedata = globaldevicedata;
                minifir1.globaldevicedata = globaldevicedata;
                minidynamics1.globaldevicedata = globaldevicedata;
                minixover1.globaldevicedata = globaldevicedata;
                minimisc1.globaldevicedata = minirouting.globaldevicedata = globaldevicedata;


                // Function-ID lookup: each name is copied with a trailing null into the buffer
                // mr.lParam points to and sent as a FUNCTION request. The ID is read from mr.idc
                // before the next name overwrites that buffer.
                globaldevicedata.mr.request = REQUESTTYPE.FUNCTION;
                globaldevicedata.mr.idc = 0;
                globaldevicedata.mr.wParam = new IntPtr(0);
                globaldevicedata.mr.pszKeyword = null;
                string str = "LoadPreset" + '\0';
                Marshal.Copy(DEVICE.enc.GetBytes(str), 0, globaldevicedata.mr.lParam, str.Length);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
                loadpresetid = globaldevicedata.mr.idc;

                str = "SavePreset" + '\0';
                Marshal.Copy(DEVICE.enc.GetBytes(str), 0, globaldevicedata.mr.lParam, str.Length);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
                savepresetid = globaldevicedata.mr.idc;

                str = "PresetConfiguration" + '\0';
                Marshal.Copy(DEVICE.enc.GetBytes(str), 0, globaldevicedata.mr.lParam, str.Length);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
                configid = globaldevicedata.mr.idc;

                str = "FullEdit" + '\0';
                Marshal.Copy(DEVICE.enc.GetBytes(str), 0, globaldevicedata.mr.lParam, str.Length);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
                fulleditid = globaldevicedata.mr.idc;


                str = "DirtyFlag" + '\0';
                Marshal.Copy(DEVICE.enc.GetBytes(str), 0, globaldevicedata.mr.lParam, str.Length);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
                dirtyflagid = globaldevicedata.mr.idc;

                enable_events = true;
            }
        }

        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {

        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
        }
        
        /// <summary>
        /// Passes the tick's wParam and lParam unchanged to each mini control in turn, then leaves
        /// mr marked as a read of an integer. Always returns 0.
        /// </summary>
        public int OnTimer(int wParam, int lParam)
        {
            minichanneleq1.OnTimer(wParam, lParam);
            minilinearrayeq1.OnTimer(wParam, lParam);
            minichanneldelay1.OnTimer(wParam, lParam);
            minilinearraydelay1.OnTimer(wParam, lParam);
            minixover1.OnTimer(wParam, lParam);
            minifir1.OnTimer(wParam, lParam);
            minidynamics1.OnTimer(wParam, lParam);
            minixover1.OnTimer(wParam, lParam);
            minirouting.OnTimer(wParam, lParam);
            minimisc1.OnTimer(wParam, lParam);
            globaldevicedata.mr.request = REQUESTTYPE.READ;
            globaldevicedata.mr.type = MDATATYPE.TYPE_STRING;
            globaldevicedata.mr.type = MDATATYPE.TYPE_INT;

            return 0;
        }

        private void channeleq_ToolTipOpening(object sender, ToolTipEventArgs e)
        {

        }

        /// <summary>
        /// Clicking a block in the flow only checks the main window's toggle for that block; this
        /// view stays visible.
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

        private void channeldelay_ToolTipOpening(object sender, ToolTipEventArgs e)
        {

        }

        private void channeldelay_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            globaldevicedata.mainwindow.channeldelaybtn.IsChecked = true;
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
        /// Tunneling preview handler, so it runs before the mini control sees the click. Tag must
        /// hold an integer string set in markup, or int.Parse throws; here it selects which array
        /// EQ dialog opens. This view is hidden before the dialog is shown.
        /// </summary>
        private void minilinearrayeq_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniEQControl mc = sender as MiniEQControl;
            int arr = int.Parse(mc.Tag.ToString());
            globaldevicedata.mainwindow.linearrayeqbtn.IsChecked = true;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowArrayEQDialog(arr);
        }

        private void minichanneleq_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniEQControl mc = sender as MiniEQControl;
            int arr = int.Parse(mc.Tag.ToString());
            globaldevicedata.mainwindow.channeleqbtn.IsChecked = true;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowSpeakerEQDialog(arr);
        }

        private void minilinearraydelay_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniDelayControl mc = sender as MiniDelayControl;
            int arr = int.Parse(mc.Tag.ToString());
            globaldevicedata.mainwindow.linearraydelaybtn.IsChecked = true;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowArrayDelayDialog();
        }

        private void minichanneldelay_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniDelayControl mc = sender as MiniDelayControl;
            int arr = int.Parse(mc.Tag.ToString());
            globaldevicedata.mainwindow.channeldelaybtn.IsChecked = true;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowSpeakerDelayDialog();
        }

        private void minixover_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniXOverControl mc = sender as MiniXOverControl;
            int arr = int.Parse(mc.Tag.ToString());
            globaldevicedata.mainwindow.xoverbtn.IsChecked = true;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowXOverDialog(arr);
        }

        private void minifir_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniFirControl mc = sender as MiniFirControl;
            int arr = int.Parse(mc.Tag.ToString());
            globaldevicedata.mainwindow.firbtn.IsChecked = true;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowFIRDialog(arr);
        }

        private void minidynamics_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniDynamicsControl mc = sender as MiniDynamicsControl;
            int arr = int.Parse(mc.Tag.ToString());
            globaldevicedata.mainwindow.dynamicsbtn.IsChecked = true;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowDynamicsDialog(arr);
        }

        private void UserControl_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {

        }

        //**************************************************************************************************

        // Definitionen für Scenenverwaltung

        private void LoadPreset(LoadPresetSelection sender, string p, ref Label l, int tag)
        {
            // The confirmation appears only once the LoadPreset ID is known. It defaults to No,
            // and any answer but Yes leaves the device untouched.
            if (loadpresetid != 0 && MessageBox.Show("Be aware that loading a program that does not fit to the connected loudspeakers may damage them!\nAlso be aware that the actual data will be lost if they have not been stored, yet!\n\nAre you sure you want to proceed?", "Preset Recall", MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) == MessageBoxResult.Yes)
            {
                // Sends the chosen preset name, with a trailing null, as a string write under
                // loadpresetid.
                p += '\0';
                globaldevicedata.mr.request = REQUESTTYPE.WRITE;
                globaldevicedata.mr.type = MDATATYPE.TYPE_STRING;
                globaldevicedata.mr.idc = loadpresetid;
                Marshal.Copy(DEVICE.enc.GetBytes(p), 0, globaldevicedata.mr.lParam, p.Length);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
            }
        }

        private void SavePreset(LoadPresetSelection sender, string p, ref Label l, int tag)
        {
            // Storing asks for no confirmation; it runs only once the SavePreset ID is known.
            if (savepresetid != 0)
            {
                p += '\0';
                globaldevicedata.mr.request = REQUESTTYPE.WRITE;
                globaldevicedata.mr.type = MDATATYPE.TYPE_STRING;
                globaldevicedata.mr.idc = savepresetid;
                Marshal.Copy(DEVICE.enc.GetBytes(p), 0, globaldevicedata.mr.lParam, p.Length);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
                // Read after the call, so the label shows whatever title the device object holds
                // once the store request returns.
                l.Content = globaldevicedata.presettitle;
            }
        }

        /// <summary>
        /// A button Tag of 0 opens the selection dialog in recall mode, wired to LoadPreset; any
        /// other value opens store mode, wired to SavePreset. The dialog calls back through its
        /// Preset delegate, so the actual device write happens in those two methods.
        /// </summary>
        private void storeas_recall_Click(object sender, RoutedEventArgs e)
        {
            int tag = int.Parse((sender as Button).Tag.ToString());            
            LoadPresetSelection lps = new LoadPresetSelection();
            lps.Owner = globaldevicedata.mainwindow;
            lps.globaldevicedata = globaldevicedata;
            lps.ShowInTaskbar = false;
            if (tag == 0)
            {
                lps.Title = "Recall Preset ...";
                lps.Preset = new LoadPresetSelection.DelegateFunction(LoadPreset);
                lps.f.IsChecked = true;
                lps.SetButtons(0);
            }
            else
            {
                lps.Title = "Store Preset ...";
                lps.Preset = new LoadPresetSelection.DelegateFunction(SavePreset);
                lps.u.IsChecked = true;
                lps.SetButtons(1);
                // In store mode, option f is removed unless the left Windows key is held while
                // clicking, so it is offered only with that key down.
                if ((Keyboard.GetKeyStates(Key.LWin) & KeyStates.Down) == 0)
                    lps.sp.Children.Remove(lps.f);

            }

            // Places the dialog 50 px right of and below the pointer: a mouse at (100, 40) in an
            // owner at Left 200, Top 150 gives Left 350, Top 240.
            System.Windows.Point position = Mouse.GetPosition(lps.Owner);
            lps.Left = position.X + lps.Owner.Left + 50;
            lps.Top = position.Y + lps.Owner.Top + 50;
            // Sharing the owner's resources lets the dialog use the main window's styles.
            lps.Resources = lps.Owner.Resources;

            // Modal: the click handler returns only after the dialog closes.
            lps.ShowDialog();
        }

        private void importpreset_Click(object sender, RoutedEventArgs e)
        {
            // Import and export both run inside the native library with only the device handle; no
            // managed state changes here.
            ImportPreset(globaldevicedata.hdev);
        }

        private void exportpreset_Click(object sender, RoutedEventArgs e)
        {
            ExportPreset(globaldevicedata.hdev);
        }

        public void CopyPresetCommandPreviewCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
        }

        /// <summary>
        /// Always enabled, so copy is never greyed out.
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

        public void PastePresetCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Enabled only when the clipboard holds data under the DX46PRESETDATA format name.
            e.CanExecute = Clipboard.ContainsData("DX46PRESETDATA");
        }

        public void PastePresetCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            // Marking the event handled stops the routed command from bubbling further up the
            // element tree.
            e.Handled = true;
        }

    }
}
