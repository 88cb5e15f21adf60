/*
 * A user control that shows the signal flow of one DSP channel as a row of mini controls, hands
 * each of them the shared device data when it loads, and forwards clicks on a stage to the main
 * window, which then opens the full editor for it. It also shows the preset slots and the preset
 * title. Preset commands go to the native library through fnPtrCommand with the device handle, and
 * the call is skipped while that handle is zero. Copy and paste marshal a PRESET struct into raw
 * bytes that are kept on the clipboard under a custom format, then read back into the mini
 * controls. Most handlers use globaldevicedata without a null check, so the owner must set it
 * before the control loads.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shapes;
using System.Windows.Media;
using System.Windows.Media.Effects;
using System.Windows.Threading;
using System.Timers;
using System.IO;
using Microsoft.Win32;
using System.Windows.Input;

using QuasaRel;

namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for SignalFlowWindow.xaml
    /// </summary>
    public partial class SignalFlowWindow : UserControl
    {
        /// <summary>
        /// Native entry point that takes a string payload, such as a preset slot name or a title.
        /// The string is marshaled with the default DllImport character set, which is ANSI.
        /// </summary>
        [DllImport("TGXDSPUI")]
        unsafe static extern int fnPtrCommand(Int64 h, CMD cmd, int c, int idx, String s);

        /// <summary>
        /// Overload for commands that carry no string; the import and export handlers pass
        /// IntPtr.Zero through it.
        /// </summary>
        [DllImport("TGXDSPUI")]
        unsafe static extern int fnPtrCommand(Int64 h, CMD cmd, int c, int idx, IntPtr ptr);

        /// <summary>
        /// Device state shared with the main window and the mini controls. It holds the native
        /// handle hdev, the per-channel parameter arrays and the preset fields.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Starts false and becomes true only once UserControl_Loaded has wired the mini controls.
        /// DirtyFlag lowers it while it sets the checkbox in code.
        /// </summary>
        bool enable_events = false;
        /// <summary>
        /// Rectangle inside the preview tooltip's grid; mastereq_ToolTipOpening resizes it to one
        /// third of this control each time the tooltip opens.
        /// </summary>
        Rectangle r;
        VisualBrush vb;
        ToolTip tt;

        /// <summary>
        /// Settings for one input channel inside a marshaled PRESET. Field order is part of the
        /// byte layout written to the clipboard, so reordering fields changes what copy writes and
        /// what paste reads.
        /// </summary>
        public struct INPUTCHANNEL
        {
            public DSP.EQSETTING mastereqb;
            public DSP.GRAPHICEQBANK graphiceqb; // stereo input channels only !
            public DSP.MDELAY mastermdly; // stereo input channels only !
        }

        /// <summary>
        /// Fixed byte layout of a clipboard preset: ANSI strings and 4-byte packing. Each
        /// ByValArray has SizeConst 1, so each array must hold at least one element when it is
        /// marshaled. This matches the loop bound of 1 used by copy and paste.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = System.Runtime.InteropServices.CharSet.Ansi, Pack = 4)]
        struct PRESET
        {
            public int config;
            /// <summary>
            /// ByValTStr with SizeConst 30 keeps at most 29 characters plus a terminator, and
            /// longer titles are truncated during marshaling.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 30)]
            public string title;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
            public INPUTCHANNEL[] ic;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
            public DSP.MROUTING[] routing;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 1)]
            public DSP.OUTPUTCHANNEL[] oc;
        };

        enum STFLAG : int
        {
            STFLG_AMP_DV_OWNER_PW = 20,
            STFLG_AMP_DV_OWNER_ID = 21	
        }



        /// <summary>
        /// Builds the tooltip as a grid that holds rectangle r, with margin and padding set to
        /// zero. The constructor calls it once, so r exists before any tooltip handler runs.
        /// </summary>
        void CreatePreviewTooltip( )
        {
            vb = new VisualBrush();
            vb.AutoLayoutContent = true;
            var g = new Grid();
            r = new Rectangle();
            g.Children.Add(r);
            tt = new ToolTip();;
            tt.Margin = new Thickness(0);
            tt.Padding = new Thickness(0);
            tt.Content = g;
        }

        /// <summary>
        /// Each array has one slot, indexed by channel, matching the single channel that the loops
        /// here handle. UserControl_Loaded fills eight of these arrays from named XAML elements;
        /// minirouting, minimastereq and minimasterdelay are not assigned in this class, and copy
        /// and paste test minimastereq for null.
        /// </summary>
        public MiniRoutingControl[] minirouting = new MiniRoutingControl [1];
        public MiniEQControl[] minimastereq = new MiniEQControl [1];
        public MiniDelayControl[] minimasterdelay = new MiniDelayControl [1];
        public MiniEQControl[] minichanneleq = new MiniEQControl [1];
        public MiniDelayControl[] minioutputdelay = new MiniDelayControl [1];
        public MiniEQControl[] minilinearrayeq = new MiniEQControl [1];
        public MiniArrayDelayControl[] minilinearraydelay = new MiniArrayDelayControl [1];
        public MiniFirControl[] minifir = new MiniFirControl [1];
        public MiniXOverControl[] minixover = new MiniXOverControl [1];
        public MiniMiscControl[] minimisc = new MiniMiscControl [1];
        public MiniDynamicsControl[] minidynamics = new MiniDynamicsControl [1];

        public SignalFlowWindow()
        {
            InitializeComponent();
            CreatePreviewTooltip();
        }

        /// <summary>
        /// Does nothing while globaldevicedata is null, and in that case enable_events also stays
        /// false.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
			if (globaldevicedata != null)
			{
          int nroutput = globaldevicedata.nrofchannels;
          int c;
          // The bound of 1 must match the length of the mini control arrays, or the indexing
          // throws.
          for (c = 0; c < 1; ++c)
          {
            minichanneleq[c] = minichanneleq1;
            minilinearrayeq[c] = minilinearrayeq1;
            minioutputdelay[c] = minioutputdelay1;
            minilinearraydelay[c] = minilinearraydelay1;
            minifir[c] = minifir1;
            minixover[c] = minixover1;
            minimisc[c] = minimisc1;
            minidynamics[c] = minidynamics1;
          }
          for (int loop = 0; loop < 1; ++loop) //input channels
          {
              // The chained assignment gives every mini control the same DEVICE reference, so a
              // change made through any of them is seen by all of them.
              minichanneleq[loop].globaldevicedata =
                  minilinearrayeq[loop].globaldevicedata =
                  minioutputdelay[loop].globaldevicedata =
                  minilinearraydelay[loop].globaldevicedata =
                  minifir[loop].globaldevicedata =
                  minixover[loop].globaldevicedata =
                  minimisc[loop].globaldevicedata =
                  minidynamics[loop].globaldevicedata =
                  
                  globaldevicedata;
          }
          // Raised last, once every control holds the device data.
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
        /// Hides every stage of slot c when the device reports a positive channel count and c is at
        /// or beyond that count. With one slot and a count of 0, the guard is false and nothing is
        /// hidden.
        /// </summary>
        public void setNrOfChannels()
        {
            int c, rt, rtq,cms;
            for (c = 0; c < 1; ++c)
            {
            if (globaldevicedata.nrofchannels > 0 &&
                    c >= globaldevicedata.nrofchannels)
                {
                  MiniEQControl
                    ce = minichanneleq[c],
                    le = minilinearrayeq[c];
                  MiniDelayControl
                    cd = minioutputdelay[c];
                  MiniArrayDelayControl
                    ld = minilinearraydelay[c];
                  MiniFirControl
                    cf = minifir[c];
                  MiniXOverControl
                    cx = minixover[c]
                    ;
                  MiniMiscControl cm = minimisc[c];
                  MiniDynamicsControl cy = minidynamics[c];

                  ce.Visibility = le.Visibility = cd.Visibility = ld.Visibility =
                      cf.Visibility = cx.Visibility = cm.Visibility
                       = cy.Visibility
                      = Visibility.Hidden;
                }
            }
            // Copies the short label of each channel into its misc caption. This requires
            // nrofchannels not to exceed the length of minimisc.
            if (globaldevicedata.tgx)
            {
              for (cms = 0; cms < globaldevicedata.nrofchannels; ++cms)
              {
                minimisc[cms].Caption = globaldevicedata.tgxchannelshortlabel[cms];
              }
            }
        }

        public void SetPresetTitle(string v)
        {
          // The chained assignment stores the title in the device data and in the textbox at once.
          presettitle.Text = globaldevicedata.presettitle = v;
        }

        /// <summary>
        /// Maps the loaded preset index to a label. Indexes 0 to 19 give U01 to U20 and enable the
        /// save button; index 20 gives F01 and disables it. For example, 4 gives "U05".
        /// </summary>
        public void SetLoadedPreset(string v)
        {
          if (globaldevicedata.devicesetting.loadedpreset >= 0 && globaldevicedata.devicesetting.loadedpreset < 20)
          {
            // D2 pads to two digits, so index 0 gives "U01".
            loadedpreset.Content = "U" + (globaldevicedata.devicesetting.loadedpreset+1).ToString("D2");
            this.savepreset.IsEnabled = true;
          }
          else
          if (globaldevicedata.devicesetting.loadedpreset < 21)
          {
            loadedpreset.Content = "F" + ((globaldevicedata.devicesetting.loadedpreset - 20)+1).ToString("D2");
            this.savepreset.IsEnabled = false;
          }
          else
            loadedpreset.Content = "-";
          // Same label mapping for the initial preset, without touching the save button.
          if (globaldevicedata.devicesetting.initialpreset < 20)
          {
            initialpreset.Content = "U" + (globaldevicedata.devicesetting.initialpreset+1).ToString("D2");
          }
          else
          if (globaldevicedata.devicesetting.initialpreset < 21)
          {
            initialpreset.Content = "F" + ((globaldevicedata.devicesetting.initialpreset - 20)+1).ToString("D2");
          }
          else
            initialpreset.Content = "-";
        }

        /// <summary>
        /// Sets the checkbox while enable_events is false, then restores the flag to true whatever
        /// its earlier value was.
        /// </summary>
        public void DirtyFlag(bool v)
        {
            enable_events = false;
            dirtyflag.IsChecked = v;
            enable_events = true;
        }
        
        public void SetStateFlags()
        {
            // The XOR is true only when the enabled state of the button disagrees with the online
            // state. If offline and enabled, true ^ false disables it; if online and disabled,
            // false ^ true enables it.
            if ((globaldevicedata.supervision.online == 0) ^ !this.protectpreset.IsEnabled)
            {
                this.protectpreset.IsEnabled = globaldevicedata.supervision.online != 0;
            }
        }

        public void SetDeviceSettingsParameter()
        {
        }

        public void SetSelectionParameter(int c)
        {
        }

        // mouse double click handlers

        private void mastereq_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
          // Scales the preview rectangle to one third of this control's current size.
          r.Height = this.ActualHeight/3.0;
          r.Width = this.ActualWidth/3.0;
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

        private void channeleq_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
          // Selects the main window's toggle for the channel EQ stage; the other
          // MouseLeftButtonDown handlers do the same for their own stages.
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

        private void minimastereq_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniEQControl mn = sender as MiniEQControl;
            // The Tag must hold an integer channel index. A non-numeric Tag makes int.Parse throw,
            // and a null Tag throws on ToString.
            int c = int.Parse(mn.Tag.ToString());
        }

        private void minirouting_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniRoutingControl mr = sender as MiniRoutingControl;
            int c = int.Parse(mr.Tag.ToString());
        }

        private void minilinearrayeq_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniEQControl mn = sender as MiniEQControl;
            int c = int.Parse (mn.Tag.ToString());
            // Order: select the main window's stage button, hide this view, then open the array EQ
            // dialog for channel c.
            globaldevicedata.mainwindow.linearrayeqbtn.IsChecked = true;
          this.Visibility = System.Windows.Visibility.Hidden;
          globaldevicedata.mainwindow.ShowArrayEQDialog(c);
        }

        private void minichanneleq_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
          MiniEQControl mn = sender as MiniEQControl;
          int c = int.Parse(mn.Tag.ToString());
          globaldevicedata.mainwindow.channeleqbtn.IsChecked = true;
          this.Visibility = System.Windows.Visibility.Hidden;
          // Opens the speaker EQ dialog for the channel taken from the sender's Tag.
          globaldevicedata.mainwindow.ShowSpeakerEQDialog(c);
        }

        private void minimasterdelay_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniDelayControl mn = sender as MiniDelayControl;
            int c = int.Parse (mn.Tag.ToString());
            this.Visibility = System.Windows.Visibility.Hidden;
            // The master delay dialog takes no channel, so the parsed index is not passed.
            globaldevicedata.mainwindow.ShowMasterDelayDialog();
        }

        private void minilinearraydelay_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniArrayDelayControl mn = sender as MiniArrayDelayControl;
            int c = int.Parse (mn.Tag.ToString());
            globaldevicedata.mainwindow.linearraydelaybtn.IsChecked = true;
            this.Visibility = System.Windows.Visibility.Hidden;
            // The array delay dialog also opens without a channel index.
            globaldevicedata.mainwindow.ShowArrayDelayDialog();
        }

        private void minioutputdelay_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniDelayControl mn = sender as MiniDelayControl;
            int c = int.Parse(mn.Tag.ToString());
            globaldevicedata.mainwindow.outputdelaybtn.IsChecked = true;
            this.Visibility = System.Windows.Visibility.Hidden;
            // Same pattern for the speaker delay dialog, again without a channel index.
            globaldevicedata.mainwindow.ShowSpeakerDelayDialog();
        }

        private void minixover_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniXOverControl ms = sender as MiniXOverControl;
            int c = int.Parse (ms.Tag.ToString());
            globaldevicedata.mainwindow.xoverbtn.IsChecked = true;
            this.Visibility = System.Windows.Visibility.Hidden;
            // Passes the parsed channel to the crossover dialog.
            globaldevicedata.mainwindow.ShowXOverDialog(c);
        }

        private void minifir_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniFirControl mf = sender as MiniFirControl;
            int c = int.Parse(mf.Tag.ToString());
            globaldevicedata.mainwindow.firbtn.IsChecked = true;
            this.Visibility = System.Windows.Visibility.Hidden;
            // Passes the parsed channel to the FIR dialog.
            globaldevicedata.mainwindow.ShowFIRDialog(c);
        }

        private void minidynamics_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
          MiniDynamicsControl md = sender as MiniDynamicsControl;
          int c = int.Parse(md.Tag.ToString());
          globaldevicedata.mainwindow.dynamicsbtn.IsChecked = true;
          this.Visibility = System.Windows.Visibility.Hidden;
          // Passes the parsed channel to the dynamics dialog.
          globaldevicedata.mainwindow.ShowDynamicsDialog(c);
        }
        
        /// <summary>
        /// Callback given to LoadPresetSelection.Preset for recall; l and tag belong to the
        /// callback signature. The warning box defaults to No, so only an explicit Yes sends the
        /// load command.
        /// </summary>
        private void LoadPreset(LoadPresetSelection sender, String p, ref Label l, int tag)
        {
            MessageBoxResult result =
                MessageBox.Show("Be aware that loading a program that does not fit to the connected loudspeakers may damage them!\nAlso be aware that the actual data will be lost if they have not been stored, yet!\n\nAre you sure you want to proceed?", "Preset Recall",
                    MessageBoxButton.YesNo,
                    MessageBoxImage.Warning,
                    MessageBoxResult.No);

            if (result == MessageBoxResult.Yes)
            {
              // Appends an explicit NUL so that the native side receives a terminated slot name.
              String d = p + "\0";
              if (globaldevicedata.hdev != 0)
              {
                fnPtrCommand(globaldevicedata.hdev, CMD.LOADPRESET, 0, 0, d);
              }
            }
        }

        /// <summary>
        /// Store callback, with no confirmation. It updates label l with the current title before
        /// it sends the save command, and only while a device handle exists.
        /// </summary>
        private void SavePreset( LoadPresetSelection sender, String p, ref Label l, int tag)
        {
          String d = p + "\0";
          if (globaldevicedata.hdev != 0)
          {
            l.Content = globaldevicedata.presettitle;
            fnPtrCommand(globaldevicedata.hdev, CMD.SAVEPRESET, 0, 0, d);
          }
        }

        /// <summary>
        /// Callback that makes the chosen slot the initial preset, sending it as a NUL-terminated
        /// name.
        /// </summary>
        private void InitialPreset(LoadPresetSelection sender, String p, ref Label l, int tag)
        {
          String d = p + "\0";
          if (globaldevicedata.hdev != 0)
          {
              fnPtrCommand(globaldevicedata.hdev, CMD.INITIALPRESET, 0, 0, d);
          }
        }

        /// <summary>
        /// Saves over the slot shown in the loaded preset label, so a label of "U05" sends "U05\0".
        /// </summary>
        unsafe void store_Click(object sender, RoutedEventArgs e)
        {
            String d = loadedpreset.Content.ToString() + "\0";
            if (globaldevicedata.hdev != 0)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.SAVEPRESET, 0, 0, d);
            }
        }

        /// <summary>
        /// A Tag of 0 opens the dialog for recall; any other value opens it for store. The radio
        /// buttons are first preset from the current label, where any label not starting with 'U'
        /// selects F, and each branch then overrides that choice.
        /// </summary>
        unsafe void storeas_recall_Click(object sender, RoutedEventArgs e)
        {
            int tag = int.Parse((sender as Button).Tag.ToString());

            LoadPresetSelection lps = new LoadPresetSelection();
          if (loadedpreset.Content.ToString()[0] == 'U')
          {
            lps.u.IsChecked = true;
            lps.f.IsChecked = false;
          }
          else
          {
            lps.u.IsChecked = false;
            lps.f.IsChecked = true;
          }
            lps.Owner = globaldevicedata.mainwindow;
            lps.globaldevicedata = globaldevicedata;
            lps.ShowInTaskbar = false;
            if (tag == 0)
            {
              lps.Title = "Recall Preset ...";
              lps.Preset = LoadPreset;
              lps.f.IsChecked = true;
              lps.SetButtons(0);
              lps.f.Visibility = Visibility.Visible;
              lps.u.Visibility = Visibility.Visible;
              lps.l.Visibility = System.Windows.Visibility.Hidden;
            }
            else
            {
              lps.Title = "Store Preset ...";
              lps.Preset = SavePreset;
              lps.u.IsChecked = true;
              lps.SetButtons(1);
              // Bit 1 of the key state is KeyStates.Down. Unless left Win is held, store hides the
              // U/F choice and shows l instead.
              if (((int)Keyboard.GetKeyStates(Key.LWin) & 1) == 0)
              {
                  lps.f.Visibility = System.Windows.Visibility.Hidden;
                  lps.u.Visibility = System.Windows.Visibility.Hidden;
                  lps.l.Visibility = System.Windows.Visibility.Visible;
              }
            }
            // Mouse position relative to the owner plus the owner's screen origin, offset by 50.
            // Owner at (100,200) and mouse at (30,40) place the dialog at (180,290).
            Point p = Mouse.GetPosition(lps.Owner);
            lps.Left = p.X + lps.Owner.Left + 50;
            lps.Top = p.Y + lps.Owner.Top + 50;
            // Shares the owner's resources so that the dialog picks up the same styles. ShowDialog
            // blocks until it closes.
            lps.Resources = lps.Owner.Resources;
            lps.ShowDialog();
        }

        private void presettitle_PreviewKeyDown(object sender, KeyEventArgs e)
        {
          // Swallows the comma key so that it can never be typed into the title.
          if (e.Key == Key.OemComma)
          {
            e.Handled = true;
            return;
          }
          // Return and Tab commit the title; marking Tab handled also keeps focus from moving.
          // This send passes the title without the appended NUL that the slot commands use.
          if (e.Key == Key.Return || e.Key == Key.Tab)
          {
              e.Handled = true;
              globaldevicedata.presettitle = this.presettitle.Text;
              if (globaldevicedata.hdev != 0)
                fnPtrCommand(globaldevicedata.hdev, CMD.PRESETTITLE, 0, 0, globaldevicedata.presettitle);
          }
          else
          if (e.Key == Key.Escape)
          {
            e.Handled = true;
            // Escape throws away the edit and shows the stored title again.
            presettitle.Text = globaldevicedata.presettitle;
          }
        }

        private void presettitle_LostFocus(object sender, RoutedEventArgs e)
        {
            // Leaving the box also reverts the text, so only Return or Tab keep an edit.
            presettitle.Text = globaldevicedata.presettitle;
        }

        private void UserControl_LoadPresetSelectionParameter(object sender, RoutedEventArgs e)
        {
          // The cast gives null for any other argument type, and the next line would then throw.
          LoadPresetEventArgs eev = e as LoadPresetEventArgs;
          loadedpreset.Content = eev.loadpreset;
        }

        private void importpreset_Click(object sender, RoutedEventArgs e)
        {
          if (globaldevicedata.hdev != 0)
            fnPtrCommand(globaldevicedata.hdev, CMD.IMPORTPRESET, 0, 0, IntPtr.Zero);
        }

        private void exportpreset_Click(object sender, RoutedEventArgs e)
        {
          if (globaldevicedata.hdev != 0)
            fnPtrCommand(globaldevicedata.hdev, CMD.EXPORTPRESET, 0, 0, IntPtr.Zero);
        }

        /// <summary>
        /// Routed commands owned by this type; the handlers below answer their CanExecute and
        /// Executed queries.
        /// </summary>
        public static RoutedCommand CopyPresetCommand = new RoutedCommand("CopyPresetCommand", typeof(SignalFlowWindow));
        public static RoutedCommand PastePresetCommand = new RoutedCommand("PastePresetCommand", typeof(SignalFlowWindow));

        public void CopyPresetCommandPreviewCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {

        }

        public void CopyPresetCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            // Copy is always available.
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
          // Paste is enabled only while the clipboard holds data in the custom preset format.
          e.CanExecute = Clipboard.ContainsData ("TGXPRESETDATA");
        }

        public void PastePresetCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
          e.Handled = true;
        }

        /// <summary>
        /// Reads Marshal.SizeOf(PRESET) bytes from the clipboard stream into unmanaged memory,
        /// converts them to a PRESET, and frees the memory before any field is used. The method
        /// returns at once if the clipboard entry is not a MemoryStream.
        /// </summary>
        unsafe private void pastepreset_Click(object sender, RoutedEventArgs e)
        {
            MemoryStream o = Clipboard.GetData("TGXPRESETDATA") as MemoryStream;
            if (o == null)
                return;
            PRESET pr = new PRESET();
            int s = Marshal.SizeOf(pr);
            byte[] buffer = new byte[s];
            o.Read(buffer, 0, s);
            IntPtr pBuff = Marshal.AllocHGlobal(s);
            Marshal.Copy(buffer, 0, pBuff, s);
            pr = (PRESET)Marshal.PtrToStructure(pBuff, typeof(PRESET));
            Marshal.FreeHGlobal(pBuff);
            globaldevicedata.presettitle = pr.title;
            // Clears the shared StringBuilder, then sets its length to 64, which pads with NUL
            // characters or cuts longer text. Replace then strips every NUL, so "Main" becomes
            // "Main" followed by 60 NULs and ends as "Main".
            globaldevicedata.sb.Length = 0;
            globaldevicedata.sb.Append(globaldevicedata.presettitle);
            globaldevicedata.sb.Length = 64;
            presettitle.Text = globaldevicedata.presettitle = globaldevicedata.sb.ToString().Replace("\x00", String.Empty);

            int c = 0;

            for (c = 0; c < 1; ++c)
            {
                // Input channel data is applied only when the master EQ slot has been assigned.
                if (minimastereq[c] != null)
                {
                    minimastereq[c].PasteEQ(ref pr.ic[c].mastereqb);
                    minimasterdelay[c].PasteDelay(ref pr.ic[c].mastermdly);
                }
            }

            for (c = 0; c < 1; ++c)
            {
                if (minichanneleq[c] != null)
                {
                    // Each Paste method receives a ref into the preset copy, so it reads the
                    // pasted values directly from the struct.
                    minichanneleq[c].PasteEQ(ref pr.oc[c].channeleqb);
                    minioutputdelay[c].PasteDelay(ref pr.oc[c].channelmdly);
                    minilinearrayeq[c].PasteEQ(ref pr.oc[c].arrayeqb);
                    minilinearraydelay[c].PasteDelay(ref pr.oc[c].arraymdly);
                    minixover[c].PasteXOver(ref pr.oc[c].xov);
                    minidynamics[c].PasteDynamics(ref pr.oc[c].dynamics);
                    minifir[c].PasteFir(ref pr.oc[c].firparameter);
                    // The device data is updated first, and SetLevel and SetLeds then refresh the
                    // misc control from it.
                    globaldevicedata.level[c] = pr.oc[c].level;
                    minimisc[c].SetLevel(globaldevicedata.level[c]);
                  globaldevicedata.configled[c] = pr.oc[c].configleds;
                    minimisc[c].SetLeds();
                    minimisc[c].description = pr.oc[c].description;
                    // Same 64-character NUL trim as the title, applied to the channel description.
                    globaldevicedata.sb.Length = 0;
                    globaldevicedata.sb.Append(minimisc[c].description);
                    globaldevicedata.sb.Length = 64;
                    minimisc[c].description = globaldevicedata.sb.ToString().Replace("\x00", String.Empty);
                    minimisc[c].descriptionlabel.Text = minimisc[c].description;
                }
            }
        }

        /// <summary>
        /// Builds a PRESET from the current device arrays and mini controls, marshals it to raw
        /// bytes and puts them on the clipboard as a MemoryStream. Every ByValArray field is
        /// allocated with one element so that marshaling finds its SizeConst.
        /// </summary>
        unsafe private void copypreset_Click(object sender, RoutedEventArgs e)
        {
            PRESET pr = new PRESET();
            pr.title = globaldevicedata.presettitle;

            pr.ic = new INPUTCHANNEL[1];
            for (int c = 0; c < 1; ++c)
            {
                if (minimastereq[c] != null)
                {
                    // Ten master EQ bands are copied, and the graphic EQ below copies 31.
                    pr.ic[c].mastereqb.eqbank.nrofeq = 10;
                    pr.ic[c].mastereqb.eqbank.eqs = new DSP.EQPARAMETER[10];
                    for (int a = 0; a < 10; ++a)
                    {
                        // The ref local writes each band straight into the array element rather
                        // than into a copy.
                        ref DSP.EQPARAMETER ptr = ref pr.ic[c].mastereqb.eqbank.eqs[a];
                        ptr = globaldevicedata.mastereqarray[c, a].eq;
                    }
                    pr.ic[c].mastermdly = globaldevicedata.masterdelay[c];
                    pr.ic[c].graphiceqb.nrofeq = 31;
                    pr.ic[c].graphiceqb.eqs = new DSP.EQPARAMETER[31];
                    for (int a = 0; a < 31; ++a)
                    {
                        ref DSP.EQPARAMETER ptr = ref pr.ic[c].graphiceqb.eqs[a];
                        ptr = globaldevicedata.graphicseqarray[c, a].eq;
                    }
                }
            }

            // Allocated outside the slot check, so the routing array exists even when the channel
            // slot is empty.
            pr.routing = new DSP.MROUTING[1];

            pr.oc = new DSP.OUTPUTCHANNEL[1];
            for (int c = 0; c < 1; ++c)
            {
                if (minichanneleq[c] != null)
                {
                    {
                      ref DSP.MROUTING ptr = ref pr.routing[c];
                      ptr = globaldevicedata.routing[c];
                    }
                    pr.oc[c].channeleqb.eqbank.nrofeq = 10;
                    pr.oc[c].channeleqb.eqbank.eqs = new DSP.EQPARAMETER[10];
                    for (ushort ca = 0; ca < 10; ++ca)
                    {
                        ref DSP.EQPARAMETER ptr = ref pr.oc[c].channeleqb.eqbank.eqs[ca];
                        ptr = globaldevicedata.channeleqarray[c, ca].eq;
                    }
                    // Records 5 array EQ bands and fills only the first 5 of the 10 elements; the
                    // rest keep default values.
                    pr.oc[c].arrayeqb.eqbank.nrofeq = 5;
                    pr.oc[c].arrayeqb.eqbank.eqs = new DSP.EQPARAMETER[10];
                    for (ushort ca = 0; ca < 5; ++ca)
                    {
                        ref DSP.EQPARAMETER ptr = ref pr.oc[c].arrayeqb.eqbank.eqs[ca];
                        ptr = globaldevicedata.linearrayeqarray[c, ca].eq;
                    }
                    pr.oc[c].channelmdly = globaldevicedata.outputdelay[c];
                    pr.oc[c].arraymdly = globaldevicedata.linearraydelay[c];
                    pr.oc[c].xov = globaldevicedata.xoverarray[c].xoverex;
                    pr.oc[c].dynamics = globaldevicedata.dynamicsarray[c];
                    pr.oc[c].firparameter = globaldevicedata.firparameter[c];
                    pr.oc[c].level = globaldevicedata.level[c];
                    pr.oc[c].description = minimisc[c].description;
                    pr.oc[c].configleds = globaldevicedata.configled[c];
                }
            }

            // Converts the struct to unmanaged memory, copies it into a managed buffer, frees the
            // memory, then writes the bytes to the stream that goes on the clipboard.
            int s = Marshal.SizeOf(pr);
            byte[] buffer = new byte[s];
            MemoryStream o = new MemoryStream(s);
            IntPtr pBuff = Marshal.AllocHGlobal(s);
            Marshal.StructureToPtr(pr, pBuff, true);
            Marshal.Copy(pBuff, buffer, 0, s);
            Marshal.FreeHGlobal(pBuff);
            o.Write(buffer, 0, s);
            Clipboard.SetData("TGXPRESETDATA", o);
        }

        /// <summary>
        /// Opens the slot dialog with the InitialPreset callback, with F preselected and the
        /// buttons in mode 0, placed beside the mouse in the same way as recall.
        /// </summary>
        private void assign_Click(object sender, RoutedEventArgs e)
        {
            int tag = int.Parse((sender as Button).Tag.ToString());

            LoadPresetSelection lps = new LoadPresetSelection();
          if (loadedpreset.Content.ToString()[0] == 'U')
          {
            lps.u.IsChecked = true;
            lps.f.IsChecked = false;
          }
          else
          {
            lps.u.IsChecked = false;
            lps.f.IsChecked = true;
          }
          lps.Owner = globaldevicedata.mainwindow;
            lps.globaldevicedata = globaldevicedata;
            lps.ShowInTaskbar = false;
            lps.Title = "Set Initial Preset ...";
            lps.Preset = InitialPreset;
            lps.f.IsChecked = true;
            lps.SetButtons(0);
            Point p = Mouse.GetPosition(lps.Owner);
            lps.Left = p.X + lps.Owner.Left + 50;
            lps.Top = p.Y + lps.Owner.Top + 50;
            lps.Resources = lps.Owner.Resources;
            lps.ShowDialog();
        }

        unsafe private void unassign_Click(object sender, RoutedEventArgs e)
        {
            int tag = int.Parse((sender as Button).Tag.ToString());

            // "NONE" is sent as the initial preset name, NUL-terminated like the other slot names.
            String d = "NONE\0";
            if (globaldevicedata.hdev != 0)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.INITIALPRESET, 0, 0, d);
            }
        }

        private void protect_Click(object sender, RoutedEventArgs e)
        {

        }

  }
}
