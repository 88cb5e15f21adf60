/*
 * Shows the device's whole signal flow as one overview screen: two input chains and six output
 * chains built from small preview controls, plus a routing view, each opening the full editor in
 * the main window when clicked. On load it gives the shared DEVICE object to every preview control
 * and looks up device function ids by name, and it only becomes active once that object has been
 * set. An external timer then calls OnTimer, which passes the tick to every preview control and
 * polls the device for the loaded and initial preset names, the title, the configuration, the
 * dirty flag and the edit mode. Preset recall, store and initial-preset assignment go through a
 * LoadPresetSelection dialog that calls back into delegates here. Copy and paste pack the full
 * device state into the fixed-layout PRESET struct and place it on the clipboard. Almost every
 * device call reuses globaldevicedata.mr and its lParam buffer, so each request sets its request
 * kind, type and idc before sending.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;
using System.Windows.Media.Animation;
using System.Windows.Shell;
using System.IO;
using System.Windows.Interop;
using System.Runtime.InteropServices;
using System.Windows.Controls.Primitives;
using QuasaRel;


namespace DSPControllerUI
{
    /// <summary>
    ///  Interaction logic for SignalFlowWindow.xaml
    /// </summary>
    public partial class SignalFlowWindow : UserControl
    {
        /// <summary>
        /// Native entry points in DeviceLibrary; each takes the device handle as a 64-bit value,
        /// which is how globaldevicedata.hdev is passed to them.
        /// </summary>
        [DllImport("DeviceLibrary")]
        private static extern int LoadSpeakersettings(long h, int chan);
        /// <summary>
        /// Called by importpreset_Click with the device handle; the native side does the work and
        /// the returned value is not read.
        /// </summary>
        [DllImport("DeviceLibrary")]
        private static extern int ImportPreset(long h);
        /// <summary>
        /// Called by exportpreset_Click in the same way as ImportPreset; its result is also not
        /// read.
        /// </summary>
        [DllImport("DeviceLibrary")]
        private static extern int ExportPreset(long h);

        /// <summary>
        /// Clipboard image of a complete preset. Sequential layout with Pack 4 gives Marshal.SizeOf
        /// and StructureToPtr a fixed byte layout that copy and paste both depend on. Changing any
        /// field, its order or a SizeConst changes that layout, so data copied under one layout
        /// cannot be read back under another.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 4)]
        private struct PRESET
        {
            /// <summary>
            /// Index of the configuration combo box item; paste restores it first and stops if the
            /// combo does not end up on that index.
            /// </summary>
            public int config;
            /// <summary>
            /// Preset title stored inline as a fixed 30-character field that includes its
            /// terminator, so longer titles are cut when marshalled.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 30)]
            public String title;
            /// <summary>
            /// One entry per input; copypreset_Click allocates exactly 2, matching the two master
            /// EQ, graphic EQ and master delay previews.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
            public INPUTCHANNEL[] ic;
            /// <summary>
            /// One routing entry per output, filled from globaldevicedata.routing and handed to
            /// minirouting.Paste as a whole array.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
            public DSP.MROUTING[] routing;
            /// <summary>
            /// One output-channel block per output, matching the six-element preview arrays below.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
            public DSP.OUTPUTCHANNEL[] oc;
        }
        /// <summary>
        /// Settings for one input: master EQ bank, graphic EQ bank and master delay. It is embedded
        /// in PRESET, so its layout is part of the clipboard byte image.
        /// </summary>
        public struct INPUTCHANNEL
        {
            public DSP.EQBANK mastereqb;
            public DSP.GRAPHICEQBANK graphiceqb;
            public DSP.MDELAY mastermdly;
        }
        /// <summary>
        /// Shared device state and message buffers; the owner must set it before Loaded, otherwise
        /// nothing is wired and enable_events stays false.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Stays false until Loaded finishes. It is also cleared around programmatic changes to
        /// combo and check boxes so configuration_SelectionChanged does not treat them as user
        /// actions.
        /// </summary>
        private bool enable_events;
        /// <summary>
        /// Rectangle inside the preview tooltip; mastereq_ToolTipOpening sizes it to a third of
        /// this control.
        /// </summary>
        private System.Windows.Shapes.Rectangle r;
        private System.Windows.Media.VisualBrush vb;
        private ToolTip tt;
        /// <summary>
        /// Configuration index last read from or written to the device;
        /// configuration_SelectionChanged restores it when the user declines a change.
        /// </summary>
        private int presetconfiguration;
        /// <summary>
        /// Function ids resolved by name in Loaded; LoadPreset and SavePreset do nothing while
        /// their id is 0. fulleditflag holds the edit mode as an int, 0 for standard and 1 for full
        /// edit, and OnTimer sends it back to the device.
        /// </summary>
        private int loadpresetid, savepresetid, initialpresetid, dirtyflagid, fulleditid, fulleditflag, configid;

        /// <summary>
        /// Builds the preview tooltip once, from the constructor: a zero-margin, zero-padding
        /// ToolTip whose content is a Grid holding the rectangle r.
        /// </summary>
        private void CreatePreviewTooltip()
        {
            vb = new System.Windows.Media.VisualBrush();
            vb.AutoLayoutContent = true;
            Grid g = new Grid();
            r = new System.Windows.Shapes.Rectangle();
            g.Children.Add(r);
            tt = new ToolTip();
            tt.Margin = new Thickness(0.0);
            tt.Padding = new Thickness(0.0);
            tt.Content = g;
        }
        /// <summary>
        /// Routed commands registered under this type; the CanExecute and Executed handlers further
        /// down answer for them.
        /// </summary>
        public static RoutedCommand CopyPresetCommand = new RoutedCommand("CopyPresetCommand", typeof(SignalFlowWindow));
        public static RoutedCommand PastePresetCommand = new RoutedCommand("PastePresetCommand", typeof(SignalFlowWindow));
                
        /// <summary>
        /// Index-based access to the named preview controls from the XAML. The arrays are filled in
        /// Loaded, so they hold nulls until then, and pastepreset_Click indexes them by channel.
        /// </summary>
        public MiniEQControl[] minimastereq = new MiniEQControl[2];
        public MiniGraphicEQControl[] minigraphiceq = new MiniGraphicEQControl[2];
        public MiniDelayControl[] minimasterdelay = new MiniDelayControl[2];
        /// <summary>
        /// Output-side arrays hold six entries, with index i standing for output i in every array
        /// and in PRESET.oc.
        /// </summary>
        public MiniEQControl[] minichanneleq = new MiniEQControl[6];
        public MiniDelayControl[] minichanneldelay = new MiniDelayControl[6];
        public MiniEQControl[] minilinearrayeq = new MiniEQControl[6];
        public MiniDelayControl[] minilinearraydelay = new MiniDelayControl[6];
        public MiniFirControl[] minifir = new MiniFirControl[6];
        public MiniXOverControl[] minixover = new MiniXOverControl[6];
        public MiniMiscControl[] minimisc = new MiniMiscControl[6];
        public MiniDynamicsControl[] minidynamics = new MiniDynamicsControl[6];

        /// <summary>
        /// The tooltip is built after InitializeComponent so it exists before any ToolTipOpening
        /// handler can run.
        /// </summary>
        public SignalFlowWindow()
        {
            InitializeComponent();
            CreatePreviewTooltip();
        }

        /// <summary>
        /// Runs only when globaldevicedata is present. It fills the index arrays, gives the DEVICE
        /// object to every preview control, resolves six device function ids by name and finally
        /// enables events.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            if (globaldevicedata != null)
            {
                    // Each array slot i gets the control named with suffix i+1; paste relies on
                    // this mapping to route pr.ic[i] and pr.oc[i] to the right channel.
                    minimastereq[0] = minimastereq1; minimastereq[1] = minimastereq2;
                    minigraphiceq[0] = minigraphiceq1; minigraphiceq[1] = minigraphiceq2;
                    minimasterdelay[0] = minimasterdelay1; minimasterdelay[1] = minimasterdelay2;
                    minichanneleq[0] = minichanneleq1; minichanneleq[1] = minichanneleq2; minichanneleq[2] = minichanneleq3;
                    minichanneleq[3] = minichanneleq4; minichanneleq[4] = minichanneleq5; minichanneleq[5] = minichanneleq6;
                    minichanneldelay[0] = minichanneldelay1; minichanneldelay[1] = minichanneldelay2; minichanneldelay[2] = minichanneldelay3;
                    minichanneldelay[3] = minichanneldelay4; minichanneldelay[4] = minichanneldelay5; minichanneldelay[5] = minichanneldelay6;
                    minilinearrayeq[0] = minilinearrayeq1; minilinearrayeq[1] = minilinearrayeq2; minilinearrayeq[2] = minilinearrayeq3;
                    minilinearrayeq[3] = minilinearrayeq4; minilinearrayeq[4] = minilinearrayeq5; minilinearrayeq[5] = minilinearrayeq6;
                    minilinearraydelay[0] = minilinearraydelay1; minilinearraydelay[1] = minilinearraydelay2; minilinearraydelay[2] = minilinearraydelay3;
                    minilinearraydelay[3] = minilinearraydelay4; minilinearraydelay[4] = minilinearraydelay5; minilinearraydelay[5] = minilinearraydelay6;
                    minifir[0] = minifir1; minifir[1] = minifir2; minifir[2] = minifir3;
                    minifir[3] = minifir4; minifir[4] = minifir5; minifir[5] = minifir6;
                    minixover[0] = minixover1; minixover[1] = minixover2; minixover[2] = minixover3;
                    minixover[3] = minixover4; minixover[4] = minixover5; minixover[5] = minixover6;
                    minimisc[0] = minimisc1; minimisc[1] = minimisc2; minimisc[2] = minimisc3;
                    minimisc[3] = minimisc4; minimisc[4] = minimisc5; minimisc[5] = minimisc6;
                    minidynamics[0] = minidynamics1; minidynamics[1] = minidynamics2; minidynamics[2] = minidynamics3;
                    minidynamics[3] = minidynamics4; minidynamics[4] = minidynamics5; minidynamics[5] = minidynamics6;

                // Chained assignments give every preview control and the routing view the same
                // DEVICE instance, so they all share one handle, buffer and cached state.
                minimastereq1.globaldevicedata = minimastereq2.globaldevicedata = 
                minimasterdelay1.globaldevicedata = minimasterdelay2.globaldevicedata =
                minigraphiceq1.globaldevicedata = minigraphiceq2.globaldevicedata = globaldevicedata;
                minichanneleq1.globaldevicedata = minichanneleq2.globaldevicedata = minichanneleq3.globaldevicedata = 
                minichanneleq4.globaldevicedata = minichanneleq5.globaldevicedata = minichanneleq6.globaldevicedata = globaldevicedata;
                minilinearrayeq1.globaldevicedata = minilinearrayeq2.globaldevicedata = minilinearrayeq3.globaldevicedata =
                minilinearrayeq4.globaldevicedata = minilinearrayeq5.globaldevicedata = minilinearrayeq6.globaldevicedata = globaldevicedata;
                minichanneldelay1.globaldevicedata = minichanneldelay2.globaldevicedata = minichanneldelay3.globaldevicedata =
                minichanneldelay4.globaldevicedata = minichanneldelay5.globaldevicedata = minichanneldelay6.globaldevicedata = globaldevicedata;
                minilinearraydelay1.globaldevicedata = minilinearraydelay2.globaldevicedata = minilinearraydelay3.globaldevicedata =
                minilinearraydelay4.globaldevicedata = minilinearraydelay5.globaldevicedata = minilinearraydelay6.globaldevicedata =globaldevicedata;
                minixover1.globaldevicedata = minixover2.globaldevicedata =
                minilinearraydelay3.globaldevicedata = minilinearraydelay4.globaldevicedata = minilinearraydelay5.globaldevicedata =
                minilinearraydelay6.globaldevicedata = globaldevicedata;
                minifir1.globaldevicedata = minifir2.globaldevicedata = minifir3.globaldevicedata =
                minifir4.globaldevicedata = minifir5.globaldevicedata = minifir6.globaldevicedata =globaldevicedata;
                minidynamics1.globaldevicedata = minidynamics2.globaldevicedata = minidynamics3.globaldevicedata =
                minidynamics4.globaldevicedata = minidynamics5.globaldevicedata = minidynamics6.globaldevicedata = globaldevicedata;
                minixover1.globaldevicedata = minixover2.globaldevicedata = minixover3.globaldevicedata =
                minixover4.globaldevicedata = minixover5.globaldevicedata = minixover6.globaldevicedata =
                minimisc1.globaldevicedata = minimisc2.globaldevicedata = minimisc3.globaldevicedata =
                minimisc4.globaldevicedata = minimisc5.globaldevicedata = minimisc6.globaldevicedata =
                minirouting.globaldevicedata = globaldevicedata;
                
                // Sets up the shared request for name lookups: a FUNCTION request with idc 0,
                // whose name string is copied into lParam. The device answers by leaving the
                // function's id in mr.idc.
                globaldevicedata.mr.request = REQUESTTYPE.FUNCTION;
                globaldevicedata.mr.idc = 0;
                globaldevicedata.mr.wParam = (IntPtr)0;
                globaldevicedata.mr.pszKeyword = null;
                // The explicit terminator gives the native side an end to the name inside the
                // reused lParam buffer, which can still hold a longer earlier string.
                String n = "LoadPreset" + "\0";
                Marshal.Copy(DEVICE.enc.GetBytes(n), 0, globaldevicedata.mr.lParam, n.Length);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, (int)DATATYPE.MASTEREQ, 0, 0, ref (globaldevicedata.mr));
                // Each lookup overwrites mr.idc, so the id has to be captured right after its own
                // call; for example, the value left by the "LoadPreset" lookup becomes
                // loadpresetid.
                loadpresetid = globaldevicedata.mr.idc;
                n = "SavePreset" + "\0";
                Marshal.Copy(DEVICE.enc.GetBytes(n), 0, globaldevicedata.mr.lParam, n.Length);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, (int)DATATYPE.MASTEREQ, 0, 0, ref (globaldevicedata.mr));
                savepresetid = globaldevicedata.mr.idc;
                n = "InitialPreset" + "\0";
                Marshal.Copy(DEVICE.enc.GetBytes(n), 0, globaldevicedata.mr.lParam, n.Length);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, (int)DATATYPE.MASTEREQ, 0, 0, ref (globaldevicedata.mr));
                initialpresetid = globaldevicedata.mr.idc;
                n = "PresetConfiguration" + "\0";
                Marshal.Copy(DEVICE.enc.GetBytes(n), 0, globaldevicedata.mr.lParam, n.Length);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, (int)DATATYPE.MASTEREQ, 0, 0, ref (globaldevicedata.mr));
                // configid is used only by pastepreset_Click, which writes the configuration index
                // through this function.
                configid = globaldevicedata.mr.idc;
                n = "FullEdit" + "\0";
                Marshal.Copy(DEVICE.enc.GetBytes(n), 0, globaldevicedata.mr.lParam, n.Length);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, (int)DATATYPE.MASTEREQ, 0, 0, ref (globaldevicedata.mr));
                fulleditid = globaldevicedata.mr.idc;
                n = "DirtyFlag" + "\0";
                Marshal.Copy(DEVICE.enc.GetBytes(n), 0, globaldevicedata.mr.lParam, n.Length);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, (int)DATATYPE.MASTEREQ, 0, 0, ref (globaldevicedata.mr));
                dirtyflagid = globaldevicedata.mr.idc;

                // Events are enabled only once every id is known, so
                // configuration_SelectionChanged ignores selection changes made before this point.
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
        /// Polling entry point called from outside, with wParam and lParam passed to every preview
        /// control unchanged. It uses globaldevicedata and the ids without checks, so it must only
        /// run after Loaded has handled a non-null DEVICE. It always returns 0.
        /// </summary>
        public int OnTimer(int wParam, int lParam)
        {
            // Each preview control refreshes itself from the same tick before this control polls
            // its own values.
            minimastereq1.OnTimer(wParam, lParam);
            minimastereq2.OnTimer(wParam, lParam);
            minimasterdelay1.OnTimer(wParam, lParam);
            minimasterdelay2.OnTimer(wParam, lParam);
            minigraphiceq1.OnTimer(wParam, lParam);
            minigraphiceq2.OnTimer(wParam, lParam);
            minichanneleq1.OnTimer(wParam, lParam);
            minichanneleq2.OnTimer(wParam, lParam);
            minichanneleq3.OnTimer(wParam, lParam);
            minichanneleq4.OnTimer(wParam, lParam);
            minichanneleq5.OnTimer(wParam, lParam);
            minichanneleq6.OnTimer(wParam, lParam);
            minilinearrayeq1.OnTimer(wParam, lParam);
            minilinearrayeq2.OnTimer(wParam, lParam);
            minilinearrayeq3.OnTimer(wParam, lParam);
            minilinearrayeq4.OnTimer(wParam, lParam);
            minilinearrayeq5.OnTimer(wParam, lParam);
            minilinearrayeq6.OnTimer(wParam, lParam);
            minichanneldelay1.OnTimer(wParam, lParam);
            minichanneldelay2.OnTimer(wParam, lParam);
            minichanneldelay3.OnTimer(wParam, lParam);
            minichanneldelay4.OnTimer(wParam, lParam);
            minichanneldelay5.OnTimer(wParam, lParam);
            minichanneldelay6.OnTimer(wParam, lParam);
            minilinearraydelay1.OnTimer(wParam, lParam);
            minilinearraydelay2.OnTimer(wParam, lParam);
            minilinearraydelay3.OnTimer(wParam, lParam);
            minilinearraydelay4.OnTimer(wParam, lParam);
            minilinearraydelay5.OnTimer(wParam, lParam);
            minilinearraydelay6.OnTimer(wParam, lParam);
            minixover1.OnTimer(wParam, lParam);
            minixover2.OnTimer(wParam, lParam);
            minixover3.OnTimer(wParam, lParam);
            minixover4.OnTimer(wParam, lParam);
            minixover5.OnTimer(wParam, lParam);
            minixover6.OnTimer(wParam, lParam);
            minifir1.OnTimer(wParam, lParam);
            minifir2.OnTimer(wParam, lParam);
            minifir3.OnTimer(wParam, lParam);
            minifir4.OnTimer(wParam, lParam);
            minifir5.OnTimer(wParam, lParam);
            minifir6.OnTimer(wParam, lParam);
            minidynamics1.OnTimer(wParam, lParam);
            minidynamics2.OnTimer(wParam, lParam);
            minidynamics3.OnTimer(wParam, lParam);
            minidynamics4.OnTimer(wParam, lParam);
            minidynamics5.OnTimer(wParam, lParam);
            minidynamics6.OnTimer(wParam, lParam);
            minixover1.OnTimer(wParam, lParam);
            minixover2.OnTimer(wParam, lParam);
            minixover3.OnTimer(wParam, lParam);
            minixover4.OnTimer(wParam, lParam);
            minixover5.OnTimer(wParam, lParam);
            minixover6.OnTimer(wParam, lParam);
            minirouting.OnTimer(wParam, lParam);
            minidynamics5.OnTimer(wParam, lParam);
            minidynamics6.OnTimer(wParam, lParam);
            minimisc1.OnTimer(wParam, lParam);
            minimisc2.OnTimer(wParam, lParam);
            minimisc3.OnTimer(wParam, lParam);
            minimisc4.OnTimer(wParam, lParam);
            minimisc5.OnTimer(wParam, lParam);
            minimisc6.OnTimer(wParam, lParam);
            String n;
            // Reads the loaded preset name: READ with string type on loadpresetid. The cached name
            // is copied into the buffer first, and only a return of 1 counts as success, after
            // which the buffer is read back as an ANSI string.
            globaldevicedata.mr.request = REQUESTTYPE.READ;
            globaldevicedata.mr.type = (int)MDATATYPE.TYPE_STRING;
            globaldevicedata.mr.idc = loadpresetid;
            Marshal.Copy(DEVICE.enc.GetBytes(globaldevicedata.loadedpreset + "\0"), 0, globaldevicedata.mr.lParam, globaldevicedata.loadedpreset.Length);
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, (int)DATATYPE.MASTEREQ, 0, 0, ref (globaldevicedata.mr)) == 1)
            {
                n = Marshal.PtrToStringAnsi(globaldevicedata.mr.lParam);
                loadedpreset.Content = globaldevicedata.loadedpreset = n;
                // The store button is disabled while the loaded preset name begins with 'F' and
                // enabled for any other first character.
                savepreset.IsEnabled = (globaldevicedata.loadedpreset[0] != 'F');
            }
            // mr.request and mr.type still hold READ and string from the step above; only the id
            // and buffer contents change for the initial preset name.
            globaldevicedata.mr.idc = initialpresetid;
            Marshal.Copy(DEVICE.enc.GetBytes(globaldevicedata.initialpreset + "\0"), 0, globaldevicedata.mr.lParam, globaldevicedata.initialpreset.Length);
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, (int)DATATYPE.MASTEREQ, 0, 0, ref (globaldevicedata.mr)) == 1)
            {
                n = Marshal.PtrToStringAnsi(globaldevicedata.mr.lParam);
                initialpreset.Content = globaldevicedata.initialpreset = n;
            }
            // The StringBuilder is cleared, filled with the cached title and then set to 64
            // characters. Growing Length pads with '\0', so the device always gets a 64-character
            // buffer whatever the title length.
            globaldevicedata.sb.Length = 0;
            globaldevicedata.sb.Append(globaldevicedata.presettitle);
            globaldevicedata.sb.Length = 64;
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.PRESETTITLE, 0, 0, (globaldevicedata.sb)) == 1)
            {
                presettitle.Text = globaldevicedata.presettitle = globaldevicedata.sb.ToString();
            }
            // The type switches to int here for the dirty-flag and full-edit FUNCTION calls below;
            // the configuration read itself passes presetconfiguration by ref.
            globaldevicedata.mr.type = (int)MDATATYPE.TYPE_INT;
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.READ, PARAMETER.CONFIGURATION, 0, 0, ref presetconfiguration) == 1)
            {
                // With events off, setting SelectedIndex does not trigger the confirmation prompt
                // or a write back to the device.
                enable_events = false;
                configuration.SelectedIndex = presetconfiguration;
                // cf is true only when the selected item's text is exactly "Free Configuration";
                // all six misc controls then get LED configuration switched on, and otherwise
                // switched off.
                bool cf = (configuration.SelectedItem as ComboBoxItem).Content.ToString() == "Free Configuration";
                minimisc1.EnableLedConfiguration(cf);
                minimisc2.EnableLedConfiguration(cf);
                minimisc3.EnableLedConfiguration(cf);
                minimisc4.EnableLedConfiguration(cf);
                minimisc5.EnableLedConfiguration(cf);
                minimisc6.EnableLedConfiguration(cf);
                enable_events = true;
            }
            // Sends the checkbox's current state, as 0 or 1, in the buffer and takes the device's
            // reply as the new state; any nonzero reply checks the box.
            globaldevicedata.mr.idc = dirtyflagid;
            int check1 = Convert.ToInt32(dirtyflag.IsChecked);
            Marshal.WriteInt32(globaldevicedata.mr.lParam, check1);
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, (int)DATATYPE.MASTEREQ, 0, 0, ref (globaldevicedata.mr)) == 1)
            {
                check1 = Marshal.ReadInt32(globaldevicedata.mr.lParam);
                enable_events = false;
                dirtyflag.IsChecked = (check1 != 0);
                enable_events = true;
            }
            // Sends the last known fulleditflag and stores the reply. The full-edit and standard
            // buttons are always set to opposite states from it.
            globaldevicedata.mr.idc = fulleditid;
            Marshal.WriteInt32(globaldevicedata.mr.lParam, fulleditflag);
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, (int)DATATYPE.MASTEREQ, 0, 0, ref (globaldevicedata.mr)) == 1)
            {
                fulleditflag = Marshal.ReadInt32(globaldevicedata.mr.lParam);
                enable_events = false;
                fulledit.IsChecked = (fulleditflag != 0);
                standard.IsChecked = !fulledit.IsChecked;
                enable_events = true;
            }
            return 0;
        }

        /// <summary>
        /// Sizes the preview rectangle to a third of this control; a 900 by 600 control gives a 300
        /// by 200 rectangle.
        /// </summary>
        private void mastereq_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
            r.Height = this.ActualHeight / 3.0;
            r.Width = this.ActualWidth / 3.0;
        }

        /// <summary>
        /// Clicking a block on the diagram selects the matching toggle button in the main window;
        /// the handlers below do the same for each kind of block.
        /// </summary>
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

        private void graphiceq_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            globaldevicedata.mainwindow.graphiceqbtn.IsChecked = true;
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
        /// Tag must hold integer text naming the channel, or int.Parse throws. The handler selects
        /// the main-window button, records its name in dspdialog, hides this overview and opens the
        /// master EQ dialog for that channel.
        /// </summary>
        private void minimastereq_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniEQControl sen = sender as MiniEQControl;
            int tag = int.Parse(sen.Tag.ToString());
            
            globaldevicedata.mainwindow.mastereqbtn.IsChecked = true;
            globaldevicedata.mainwindow.dspdialog = globaldevicedata.mainwindow.mastereqbtn.Name;
            this.Visibility = System.Windows.Visibility.Hidden;
            globaldevicedata.mainwindow.ShowMasterEQDialog(tag);
        }

        /// <summary>
        /// Same pattern as the master EQ handler, opening the line-array EQ dialog for the channel
        /// in Tag.
        /// </summary>
        private void minilinearrayeq_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniEQControl sen = sender as MiniEQControl;
            int tag = int.Parse(sen.Tag.ToString());

            globaldevicedata.mainwindow.linearrayeqbtn.IsChecked = true;
            this.Visibility = System.Windows.Visibility.Hidden;
            globaldevicedata.mainwindow.ShowArrayEQDialog(tag);
        }

        /// <summary>
        /// Opens the speaker EQ dialog for the output channel given by the control's Tag.
        /// </summary>
        private void minichanneleq_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniEQControl sen = sender as MiniEQControl;
            int tag = int.Parse(sen.Tag.ToString());

            globaldevicedata.mainwindow.channeleqbtn.IsChecked = true;
            this.Visibility = System.Windows.Visibility.Hidden;
            globaldevicedata.mainwindow.ShowSpeakerEQDialog(tag);
        }

        /// <summary>
        /// Opens the graphic EQ dialog for the input given by the control's Tag.
        /// </summary>
        private void minigraphiceq_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
             MiniGraphicEQControl sen = sender as MiniGraphicEQControl;
            int tag = int.Parse(sen.Tag.ToString());

            globaldevicedata.mainwindow.graphiceqbtn.IsChecked = true;
            this.Visibility = System.Windows.Visibility.Hidden;
            globaldevicedata.mainwindow.ShowGraphicEQDialog(tag);
        }

        /// <summary>
        /// Opens the master delay dialog, whose call takes no channel argument.
        /// </summary>
        private void minimasterdelay_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniDelayControl sen = sender as MiniDelayControl;
            int tag = int.Parse(sen.Tag.ToString());

            globaldevicedata.mainwindow.masterdelaybtn.IsChecked = true;
            this.Visibility = System.Windows.Visibility.Hidden;
            globaldevicedata.mainwindow.ShowMasterDelayDialog();
        }

        /// <summary>
        /// Opens the array delay dialog, whose call takes no channel argument.
        /// </summary>
        private void minilinearraydelay_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniDelayControl sen = sender as MiniDelayControl;
            int tag = int.Parse(sen.Tag.ToString());

            globaldevicedata.mainwindow.linearraydelaybtn.IsChecked = true;
            this.Visibility = System.Windows.Visibility.Hidden;
            globaldevicedata.mainwindow.ShowArrayDelayDialog();
        }

        /// <summary>
        /// Opens the speaker delay dialog, whose call takes no channel argument.
        /// </summary>
        private void minichanneldelay_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniDelayControl sen = sender as MiniDelayControl;
            int tag = int.Parse(sen.Tag.ToString());

            globaldevicedata.mainwindow.channeldelaybtn.IsChecked = true;
            this.Visibility = System.Windows.Visibility.Hidden;
            globaldevicedata.mainwindow.ShowSpeakerDelayDialog();
        }

        /// <summary>
        /// Opens the crossover dialog for the output channel given by Tag.
        /// </summary>
        private void minixover_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniXOverControl sen = sender as MiniXOverControl;
            int tag = int.Parse(sen.Tag.ToString());

            globaldevicedata.mainwindow.xoverbtn.IsChecked = true;
            this.Visibility = System.Windows.Visibility.Hidden;
            globaldevicedata.mainwindow.ShowXOverDialog(tag);
        }

        /// <summary>
        /// Opens the FIR dialog for the output channel given by Tag.
        /// </summary>
        private void minifir_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniFirControl sen = sender as MiniFirControl;
            int tag = int.Parse(sen.Tag.ToString());

            globaldevicedata.mainwindow.firbtn.IsChecked = true;
            this.Visibility = System.Windows.Visibility.Hidden;
            globaldevicedata.mainwindow.ShowFIRDialog(tag);
        }

        /// <summary>
        /// Opens the dynamics dialog for the output channel given by Tag.
        /// </summary>
        private void minidynamics_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniDynamicsControl sen = sender as MiniDynamicsControl;
            int tag = int.Parse(sen.Tag.ToString());

            globaldevicedata.mainwindow.dynamicsbtn.IsChecked = true;
            this.Visibility = System.Windows.Visibility.Hidden;
            globaldevicedata.mainwindow.ShowDynamicsDialog(tag);
        }

        private void UserControl_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {

        }

        /// <summary>
        /// Recall callback passed to LoadPresetSelection. It needs a resolved loadpresetid and an
        /// explicit Yes on a warning whose default is No. It then writes the chosen name p with a
        /// WRITE string request. It does not touch the label; the displayed name follows on the
        /// next OnTimer read.
        /// </summary>
        private void LoadPreset(LoadPresetSelection sender, String p, ref Label l, int tag)
        {
            if (loadpresetid != 0)
            {
            if (MessageBox.Show("Be aware that loading a program that does not fit to the connected loudspeakers may damage them!\nAlso be aware that the actual data will be lost if they have not been stored, yet!\n\nAre you sure you want to proceed?", "Preset Recall", MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) == MessageBoxResult.Yes)
            {
                    // The appended terminator is counted in p.Length, so it is copied into the
                    // buffer too.
                    p += "\0";
                    globaldevicedata.mr.request = REQUESTTYPE.WRITE;
                    globaldevicedata.mr.type = (int)MDATATYPE.TYPE_STRING;
                    globaldevicedata.mr.idc = loadpresetid;
                    Marshal.Copy(DEVICE.enc.GetBytes(p), 0, globaldevicedata.mr.lParam, p.Length);
                    DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, (int)DATATYPE.MASTEREQ, 0, 0, ref (globaldevicedata.mr)); 
            }
            }
        }

        /// <summary>
        /// Store callback: writes the name p to the savepresetid function, then shows the current
        /// preset title in the label the dialog passed by ref. It does nothing while savepresetid
        /// is 0.
        /// </summary>
        private void SavePreset(LoadPresetSelection sender, String p, ref Label l, int tag)
        {
            if (savepresetid != 0)
            {
                p += "\0";
                globaldevicedata.mr.request = REQUESTTYPE.WRITE;
                globaldevicedata.mr.type = (int)MDATATYPE.TYPE_STRING;
                globaldevicedata.mr.idc = savepresetid;
                Marshal.Copy(DEVICE.enc.GetBytes(p), 0, globaldevicedata.mr.lParam, p.Length);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, (int)DATATYPE.MASTEREQ, 0, 0, ref (globaldevicedata.mr));
                l.Content = globaldevicedata.presettitle;
            }                
        }

        /// <summary>
        /// Initial-preset callback: writes p to the initialpresetid function. Its guard tests
        /// savepresetid, so it runs whenever that id was resolved.
        /// </summary>
        private void InitialPreset(LoadPresetSelection sender, String p, ref Label l, int tag)
        {
            if (savepresetid != 0)
            {
                p += "\0";
                globaldevicedata.mr.request = REQUESTTYPE.WRITE;
                globaldevicedata.mr.type = (int)MDATATYPE.TYPE_STRING;
                globaldevicedata.mr.idc = initialpresetid;
                Marshal.Copy(DEVICE.enc.GetBytes(p), 0, globaldevicedata.mr.lParam, p.Length);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, (int)DATATYPE.MASTEREQ, 0, 0, ref (globaldevicedata.mr));
            }
        }

        /// <summary>
        /// Stores straight under the currently shown preset name, with no dialog and no id check;
        /// the name is taken from the label text and given a terminator.
        /// </summary>
        private void store_Click(object sender, RoutedEventArgs e)
        {
            String p = loadedpreset.Content.ToString() + '\0';
            globaldevicedata.mr.request = REQUESTTYPE.WRITE;
            globaldevicedata.mr.type = (int)MDATATYPE.TYPE_STRING;
            globaldevicedata.mr.idc = savepresetid;
            Marshal.Copy(DEVICE.enc.GetBytes(p), 0, globaldevicedata.mr.lParam, p.Length);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, (int)DATATYPE.MASTEREQ, 0, 0, ref (globaldevicedata.mr));
        }

        /// <summary>
        /// Tag 0 opens the dialog as a recall using LoadPreset with the f option checked and button
        /// set 0. Any other Tag opens it as a store using SavePreset with u checked and button set
        /// 1, and removes the f option unless the left Windows key is held down.
        /// </summary>
        private void storeas_recall_Click(object sender, RoutedEventArgs e)
        {
            int tag = int.Parse((sender as Button).Tag.ToString());
            LoadPresetSelection l = new LoadPresetSelection();
            l.Owner = (Window)globaldevicedata.mainwindow;
            l.globaldevicedata = globaldevicedata;
            l.ShowInTaskbar = false;
            if (tag == 0)
            {
                l.Title = "Recall Preset ...";
                l.Preset = new LoadPresetSelection.DelegateFunction(LoadPreset);
                l.f.IsChecked = true;
                l.SetButtons(0);
            }
            else
            {
                l.Title = "Store Preset ...";
                l.Preset = new LoadPresetSelection.DelegateFunction(SavePreset);
                l.u.IsChecked = true; 
                l.SetButtons(1);
                    if ((Keyboard.GetKeyStates(Key.LWin) & KeyStates.Down) != KeyStates.Down)
                        l.sp.Children.Remove(l.f);
            }
            // The dialog opens 50 units right of and below the mouse, measured in screen terms:
            // owner Left 100 with the mouse at X 200 gives Left 350. It shares the owner's
            // resources and runs modally.
            Point p = Mouse.GetPosition(l.Owner);
            l.Left = p.X + l.Owner.Left + 50;
            l.Top = p.Y + l.Owner.Top + 50;
            l.Resources = l.Owner.Resources;
            l.ShowDialog();
        }

        /// <summary>
        /// Return or Tab commits the text: it updates the cached title and writes it with a
        /// terminator as PRESETTITLE. Marking the key handled also keeps Tab from moving focus.
        /// Escape restores the cached title.
        /// </summary>
        private void presettitle_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return || e.Key == Key.Tab)
            {
                e.Handled = true;
                globaldevicedata.presettitle = presettitle.Text;
                globaldevicedata.sb.Length = 0;
                globaldevicedata.sb.Append(globaldevicedata.presettitle + '\0');
                if(DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.PRESETTITLE, 0, 0, (globaldevicedata.sb)) == 1)
                    return ;
            }
            else if (e.Key == Key.Escape)
            {
                e.Handled = true;
                presettitle.Text = globaldevicedata.presettitle;
            }
        }

        /// <summary>
        /// Leaving the box always shows the cached title, so text not committed with Return or Tab
        /// is dropped, while committed text survives because the cache was updated.
        /// </summary>
        private void presettitle_LostFocus(object sender, RoutedEventArgs e)
        {
            presettitle.Text = globaldevicedata.presettitle;
        }

        /// <summary>
        /// Handler for a routed event that carries LoadPresetEventArgs; it shows the preset name
        /// from the event in the loaded-preset label.
        /// </summary>
        void UserControl_LoadPresetSelectionParameter(object sender, RoutedEventArgs e)
        {
            LoadPresetEventArgs l = e as LoadPresetEventArgs;
            loadedpreset.Content = l.loadpreset;
            
        }

        /// <summary>
        /// Ignored while enable_events is false. A user change asks for confirmation with No as the
        /// default. Declining puts the combo back on presetconfiguration with events off, so the
        /// revert does not prompt again. Accepting stores the index, writes CONFIGURATION and
        /// updates LED configuration on all six misc controls.
        /// </summary>
        private void configuration_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (enable_events)
            {
            int n = configuration.SelectedIndex;
            if (MessageBox.Show("All settings will get lost and set ot default values!\nDo you want to continue?", "Configuration Changing", MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) != MessageBoxResult.Yes)
            {
                enable_events = false;
                configuration.SelectedIndex = presetconfiguration;
                enable_events = true;
                return ;
            }
            presetconfiguration = n;
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.CONFIGURATION, 0, 0, ref presetconfiguration);
                bool cf = (configuration.SelectedItem as ComboBoxItem).Content.ToString() == "Free Configuration";
                minimisc1.EnableLedConfiguration(cf);
                minimisc2.EnableLedConfiguration(cf);
                minimisc3.EnableLedConfiguration(cf);
                minimisc4.EnableLedConfiguration(cf);
                minimisc5.EnableLedConfiguration(cf);
                minimisc6.EnableLedConfiguration(cf);
            }
        }

        /// <summary>
        /// Switching to standard mode asks for confirmation with No as the default. On decline only
        /// fulleditflag is set to 0 and nothing is written, and the next OnTimer poll resyncs both
        /// buttons from the device. On Yes, 0 is written through the full-edit function.
        /// </summary>
        private void standard_Click(object sender, RoutedEventArgs e)
        {
            if (MessageBox.Show("Settings in linked channels (upper numbers) will be overwritten!\nDo you want to continue?", "Change to Standard Mode", MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) != MessageBoxResult.Yes)
            {
                fulleditflag = 0;                
                return;
            }
            globaldevicedata.mr.request = REQUESTTYPE.WRITE;
            globaldevicedata.mr.type = (int)MDATATYPE.TYPE_INT;
            globaldevicedata.mr.idc = fulleditid;
            fulleditflag = 0;
            Marshal.WriteInt32(globaldevicedata.mr.lParam, fulleditflag);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, (int)DATATYPE.MASTEREQ, 0, 0, ref (globaldevicedata.mr));
        }

        /// <summary>
        /// Full edit is written at once as 1, with no confirmation.
        /// </summary>
        private void fulledit_Click(object sender, RoutedEventArgs e)
        {
            globaldevicedata.mr.request = REQUESTTYPE.WRITE;
            globaldevicedata.mr.type = (int)MDATATYPE.TYPE_INT;
            globaldevicedata.mr.idc = fulleditid;
            fulleditflag = 1;
            Marshal.WriteInt32(globaldevicedata.mr.lParam, fulleditflag);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, (int)DATATYPE.MASTEREQ, 0, 0, ref (globaldevicedata.mr));
        }

        /// <summary>
        /// Opens the dialog to pick the initial preset. It preselects u when the loaded preset name
        /// begins with 'U' and f otherwise, and the button set follows that choice: 0 for f, 1 for
        /// u. The choice is applied through InitialPreset.
        /// </summary>
        private void assign_Click(object sender, RoutedEventArgs e)
        {
            int tag = int.Parse((sender as Button).Tag.ToString());
            LoadPresetSelection l = new LoadPresetSelection();
            if (loadedpreset.Content.ToString()[0] == 'U')
            {
                l.u.IsChecked = true;
                l.f.IsChecked = false;
            }
            else
            {
                l.u.IsChecked = false;
                l.f.IsChecked = true;
            }                
            l.Owner = (Window)globaldevicedata.mainwindow;
            l.globaldevicedata = globaldevicedata;
            l.ShowInTaskbar = false;
            l.Title = "Set Initial Preset ...";
            l.Preset = new LoadPresetSelection.DelegateFunction(InitialPreset);
            l.SetButtons(l.f.IsChecked == true ? 0 : 1);
            Point p = Mouse.GetPosition(l.Owner);
            l.Left = p.X + l.Owner.Left + 50;
            l.Top = p.Y + l.Owner.Top + 50;
            l.Resources = l.Owner.Resources;
            l.ShowDialog();
        }

        /// <summary>
        /// Clears the initial preset by writing the name "NONE" to the initialpresetid function;
        /// the guard tests savepresetid.
        /// </summary>
        private void unassign_Click(object sender, RoutedEventArgs e)
        {
            if (savepresetid != 0)
            {
                String p = "NONE" + '\0';
                globaldevicedata.mr.request = REQUESTTYPE.WRITE;
                globaldevicedata.mr.type = (int)MDATATYPE.TYPE_STRING;
                globaldevicedata.mr.idc = initialpresetid;
                Marshal.Copy(DEVICE.enc.GetBytes(p), 0, globaldevicedata.mr.lParam, p.Length);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, (int)DATATYPE.MASTEREQ, 0, 0, ref (globaldevicedata.mr));
            }
        }

        /// <summary>
        /// Hands the device handle to the native import routine; no state here is refreshed
        /// directly, so the display follows on the next polls.
        /// </summary>
        private void importpreset_Click(object sender, RoutedEventArgs e)
        {
            ImportPreset(globaldevicedata.hdev);
        }

        private void exportpreset_Click(object sender, RoutedEventArgs e)
        {
                
            ExportPreset(globaldevicedata.hdev);
        }

        public void CopyPresetCommandPreviewCanExecute(Object sender, CanExecuteRoutedEventArgs e)
        {
        }

 
        /// <summary>
        /// Copy is always allowed.
        /// </summary>
        public void CopyPresetCommandCanExecute(Object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

 
        public void CopyPresetCommandPreviewExecuted(Object sender, ExecutedRoutedEventArgs e)
        {
        }
  
        public void CopyPresetCommandExecuted(Object sender, ExecutedRoutedEventArgs e)
        {
        }
 
       /// <summary>
       /// Paste is offered only while the clipboard holds data under the format name
       /// "DX46PRESETDATA", the same name copypreset_Click writes.
       /// </summary>
       public void PastePresetCommandCanExecute(Object sender, CanExecuteRoutedEventArgs e)
       {
            e.CanExecute = Clipboard.ContainsData("DX46PRESETDATA");
       }
 
        /// <summary>
        /// Marks the command handled and does nothing more here.
        /// </summary>
        public void PastePresetCommandExecuted(Object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// Collects every setting from globaldevicedata, plus the channel descriptions from the
        /// misc previews, into one PRESET. It marshals the struct to bytes and places them on the
        /// clipboard in a MemoryStream under the custom format name.
        /// </summary>
        void copypreset_Click(object sender, RoutedEventArgs e)
        {
            PRESET pr = new PRESET();
            pr.title = globaldevicedata.presettitle;
            pr.config = configuration.SelectedIndex;
            pr.ic = new INPUTCHANNEL[2];
            for(int i = 0; i < 2; i++)
            {
                // Master EQ banks carry 6 used bands in a 10-slot array, channel EQ also 6 of 10,
                // and array EQ 5 of 10; the graphic EQ fills all 31. Unused slots keep default
                // values.
                pr.ic[i].mastereqb.nrofeq = 6;
                pr.ic[i].mastereqb.eqs = new DSP.EQPARAMETER[10];
                for (int j = 0; j < 6; j++)
                {
                    // Assigning through the ref local writes straight into the array slot inside
                    // pr, with no separate write-back step.
                    ref DSP.EQPARAMETER eq = ref pr.ic[i].mastereqb.eqs[j];
                    eq = globaldevicedata.mastereqarray[i, j].eq;
                }
                pr.ic[i].mastermdly = globaldevicedata.masterdelay[i];
                pr.ic[i].graphiceqb.nrofeq = 31;
                pr.ic[i].graphiceqb.eqs = new DSP.EQPARAMETER[31];
                for (int j = 0; j < 31; j++)
                {
                    ref DSP.EQPARAMETER eq = ref pr.ic[i].graphiceqb.eqs[j];
                    eq = globaldevicedata.graphicseqarray[i, j].eq;
                }
            }
            pr.routing = new DSP.MROUTING[6];
            pr.oc = new DSP.OUTPUTCHANNEL[6];
            for (int i = 0; i < 6; i++)
            {
                ref DSP.MROUTING rt = ref pr.routing[i];
                rt = globaldevicedata.routing[i];
                pr.oc[i].channeleqb.nrofeq = 6;
                pr.oc[i].channeleqb.eqs = new DSP.EQPARAMETER[10];
                for (int j = 0; j < 6; j++)
                {
                    ref DSP.EQPARAMETER eq = ref pr.oc[i].channeleqb.eqs[j];
                    eq = globaldevicedata.channeleqarray[i, j].eq;
                }
                pr.oc[i].arrayeqb.nrofeq = 5;
                pr.oc[i].arrayeqb.eqs = new DSP.EQPARAMETER[10];
                for (int j = 0; j < 5; j++)
                {
                    ref DSP.EQPARAMETER eq = ref pr.oc[i].arrayeqb.eqs[j];
                    eq = globaldevicedata.linearrayeqarray[i, j].eq;
                }
                pr.oc[i].channelmdly = globaldevicedata.channeldelay[i];
                pr.oc[i].arraymdly = globaldevicedata.linearraydelay[i];
                // Only the xoverex part of each crossover entry goes into the preset.
                pr.oc[i].xov = globaldevicedata.xoverarray[i].xoverex;
                pr.oc[i].dynamics = globaldevicedata.dynamicsarray[i];
                pr.oc[i].firparameter = globaldevicedata.firparameter[i];
                pr.oc[i].level = globaldevicedata.level[i];
                // Descriptions come from the preview controls rather than globaldevicedata, so
                // Loaded must have filled minimisc before a copy.
                pr.oc[i].description = minimisc[i].description;
                pr.oc[i].configleds = globaldevicedata.configled[i];
            }
            // The struct is marshalled into an unmanaged buffer of exactly SizeOf bytes, copied
            // into a managed array and written to the stream. The unmanaged buffer is released
            // once the clipboard has the data.
            int size = Marshal.SizeOf(pr);
            byte[] arr = new byte[size];
            MemoryStream ms = new MemoryStream(size);
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(pr, ptr, true);
            Marshal.Copy(ptr, arr, 0, size);
            ms.Write(arr, 0, size);
            Clipboard.SetData("DX46PRESETDATA", ms);
            Marshal.FreeHGlobal(ptr);
        }

        /// <summary>
        /// Reverses copypreset_Click: it reads SizeOf bytes from the clipboard stream, rebuilds
        /// PRESET through an unmanaged buffer, and then applies the configuration, title and each
        /// channel's settings in turn.
        /// </summary>
        void pastepreset_Click(object sender, RoutedEventArgs e)
        {
            MemoryStream ms = (MemoryStream)Clipboard.GetData("DX46PRESETDATA");
            PRESET pr = new PRESET();
            int size = Marshal.SizeOf(pr);
            byte[] arr = new byte[size];
            ms.Read(arr, 0, size);
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.Copy(arr, 0, ptr, size);
            pr = (PRESET)Marshal.PtrToStructure(ptr, typeof(PRESET));
            Marshal.FreeHGlobal(ptr);
            // With events enabled, changing the index runs configuration_SelectionChanged and its
            // prompt. If the user declines, the combo goes back to presetconfiguration, the index
            // no longer matches pr.config, and the paste stops before anything is written.
            configuration.SelectedIndex = pr.config;
            if (configuration.SelectedIndex != pr.config)
                return;
            // The configuration is also sent through the configid function with wParam 1. wParam
            // is then put back to 0, the value the other requests leave in it.
            globaldevicedata.mr.request = REQUESTTYPE.WRITE;
            globaldevicedata.mr.type = (int)MDATATYPE.TYPE_INT;
            globaldevicedata.mr.idc = configid;
            globaldevicedata.mr.wParam = (IntPtr)1;
            int fe = Convert.ToInt32(fulledit.IsChecked);
            Marshal.WriteInt32(globaldevicedata.mr.lParam, pr.config);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, (int)DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
            globaldevicedata.mr.wParam = (IntPtr)0;
            globaldevicedata.presettitle = pr.title;
            // The title is padded to 64 characters as in OnTimer, written as PRESETTITLE, and
            // shown only when the write returns 1.
            globaldevicedata.sb.Length = 0;
            globaldevicedata.sb.Append(globaldevicedata.presettitle);
            globaldevicedata.sb.Length = 64;
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.PRESETTITLE, 0, 0, (globaldevicedata.sb)) == 1)
            {
                presettitle.Text = globaldevicedata.presettitle = globaldevicedata.sb.ToString();
            }
            // Each input's EQ, delay and graphic EQ block is handed by ref to the matching preview
            // control by index.
            for (int i = 0; i < 2; i++)
            {
                minimastereq[i].PasteEQ(ref pr.ic[i].mastereqb);
                minimasterdelay[i].PasteDelay(ref pr.ic[i].mastermdly);
                minigraphiceq[i].PasteGraphicEQ(ref pr.ic[i].graphiceqb);
            }
            minirouting.Paste(ref pr.routing);
            
            // For each output, the preview controls take their blocks by ref. Level, config LEDs
            // and description are written to the device directly, and each misc preview is updated
            // only when its write returns 1.
            for(int i = 0; i < 6; i++)
            {
                minichanneleq[i].PasteEQ(ref pr.oc[i].channeleqb);
                minichanneldelay[i].PasteDelay(ref pr.oc[i].channelmdly);
                minilinearrayeq[i].PasteEQ(ref pr.oc[i].arrayeqb);
                minilinearraydelay[i].PasteDelay(ref pr.oc[i].arraymdly);
                minixover[i].PasteXOver(ref pr.oc[i].xov);
                minidynamics[i].PasteDynamics(ref pr.oc[i].dynamics);
                minifir[i].PasteFir(ref pr.oc[i].firparameter);
                globaldevicedata.level[i] = pr.oc[i].level;
                if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.LEVEL, i, 0, ref (globaldevicedata.level[i])) == 1)
                {
                    minimisc[i].SetLevel(globaldevicedata.level[i]);
                }
                globaldevicedata.configled[i] = pr.oc[i].configleds;
                if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.CONFIGLEDS, i, 0, ref (globaldevicedata.configled[i])) == 1)
                {
                    minimisc[i].SetLeds();
                }
                minimisc[i].description = pr.oc[i].description;
                // The description goes through the same 64-character padded buffer as the title,
                // and the label shows what the buffer holds after a successful write.
                globaldevicedata.sb.Length = 0;
                globaldevicedata.sb.Append(minimisc[i].description);
                globaldevicedata.sb.Length = 64;
                if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.WRITE, PARAMETER.DESCRIPTION, i, 0, (globaldevicedata.sb)) == 1)
                {
                    minimisc[i].description = globaldevicedata.sb.ToString();
                    minimisc[i].descriptionlabel.Text = minimisc[i].description;
                }
            }
        }
    }
}
