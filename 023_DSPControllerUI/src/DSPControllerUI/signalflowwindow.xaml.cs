/*
 * Shows a per-channel signal-flow view of a DSP device with eight slots of small routing, EQ,
 * delay, FIR, crossover, misc and dynamics controls, plus the controls for recalling, storing,
 * assigning, copying and pasting presets. When it loads, it collects the XAML-named slot controls
 * into arrays indexed 0 to 7 and gives each one the shared device data object. setNrOfChannels
 * then hides the slots past the device's channel count. Clicking a slot checks the matching button
 * in the main window, hides this view and opens the detailed dialog for that channel. Preset
 * actions go to the native library through fnPtrCommand, and only when the device handle is
 * nonzero. globaldevicedata must be set before Loaded and before any public method, since they all
 * dereference it.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;
using System.Windows.Media;
using System.Windows.Shapes;

namespace DSPControllerUI
{
    public partial class SignalFlowWindow : UserControl
    {
        #region Control DLL Interface

        /// <summary>
        /// Native command entry point taking the device handle, a command code, two integers and a
        /// string marshaled as ANSI. Callers append a NUL to the string themselves before passing
        /// it.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI", EntryPoint = "fnPtrCommand", CharSet = CharSet.Ansi)]
        private static extern Int32 fnPtrCommand(Int64 h, CMD cmd, Int32 c, Int32 idx, String s);

        /// <summary>
        /// Same export, declared again with a raw pointer as the last argument. The C# compiler
        /// picks this overload whenever the argument is an IntPtr, as the import, export, copy and
        /// paste handlers pass.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI", EntryPoint = "fnPtrCommand", CharSet = CharSet.Ansi)]
        private static extern Int32 fnPtrCommand(Int64 h, CMD cmd, Int32 c, Int32 idx, IntPtr ptr);

        #endregion
        
        #region Online and connection state

        /// <summary>
        /// The members have explicit numbers, so reordering them does not change the values 20 and
        /// 21.
        /// </summary>
        private enum STFLAG {STFLG_AMP_DV_OWNER_PW=20, STFLG_AMP_DV_OWNER_ID=21};
        
        # endregion

        #region Tooltip

        private Rectangle r;
        private VisualBrush vb;
        private ToolTip tt;
        /// <summary>
        /// Builds a tooltip whose content is a grid holding the rectangle r.
        /// mastereq_ToolTipOpening resizes that rectangle, so r must exist before any tooltip
        /// opens; the constructor ensures this by calling this method.
        /// </summary>
        private void CreatePreviewTooltip()
        {
            vb = new VisualBrush();
            vb.AutoLayoutContent = true;

            Grid g = new Grid();
                
            r = new Rectangle();
            
            g.Children.Add(r);

            tt = new ToolTip();
            // Zero margin and padding let the grid and rectangle fill the tooltip right to its
            // edges.
            tt.Margin = new Thickness(0);
            tt.Padding = new Thickness(0);
            tt.Content = g;
        }

        #endregion
        
        #region Common

        /// <summary>
        /// Device state shared with every slot control and with the dialogs this view opens. It
        /// also links back to the main window. If it is still null when the control loads, the slot
        /// arrays are never filled.
        /// </summary>
        public DEVICE globaldevicedata = null;
        /// <summary>
        /// Stays false until Loaded has wired every slot. DirtyFlag briefly clears it around a
        /// programmatic checkbox change.
        /// </summary>
        private Boolean enable_events = false;

        #endregion

        #region Control creation
        /// <summary>
        /// Each array has exactly eight slots whatever the device's channel count. Index n holds
        /// the XAML control whose name ends in n+1.
        /// </summary>
        public MiniRoutingControl[] minirouting = new MiniRoutingControl[8];
        public MiniEQControl[] minimastereq = new MiniEQControl[8];
        public MiniDelayControl[] minimasterdelay = new MiniDelayControl[8];

        public MiniEQControl[] minichanneleq = new MiniEQControl[8];
        public MiniDelayControl[] minioutputdelay = new MiniDelayControl[8];
        public MiniEQControl[] minilinearrayeq = new MiniEQControl[8];
        public MiniArrayDelayControl[] minilinearraydelay = new MiniArrayDelayControl[8];
        public MiniFirControl[] minifir = new MiniFirControl[8];
        public MiniXOverControl[] minixover = new MiniXOverControl[8];
        public MiniMiscControl[] minimisc = new MiniMiscControl[8];
        public MiniDynamicsControl[] minidynamics = new MiniDynamicsControl[8];

        public Label[] channellabel = new Label[8];
        
        /// <summary>
        /// InitializeComponent creates the named XAML controls that Loaded gathers into the arrays.
        /// The tooltip is built after that.
        /// </summary>
        public SignalFlowWindow()
        {
            InitializeComponent();
            
            CreatePreviewTooltip();
        }

        #endregion
        #region Events

        /// <summary>
        /// Runs only when device data is present, so an owner that sets globaldevicedata after load
        /// leaves the arrays full of nulls. Every public method that indexes the arrays depends on
        /// this handler having run.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            if(globaldevicedata!=null)
            {
                Int32 i=globaldevicedata.nrofchannels;

                // Array index equals channel index. For example, minirouting[2] is minirouting3,
                // the same index the slot's Tag later hands to the main window's dialogs.
                minirouting[0]=minirouting1;
                minirouting[1]=minirouting2;
                minirouting[2]=minirouting3;
                minirouting[3]=minirouting4;
                minirouting[4]=minirouting5;
                minirouting[5]=minirouting6;
                minirouting[6]=minirouting7;
                minirouting[7]=minirouting8;
                
                channellabel[0]=channellabel1;
                channellabel[1]=channellabel2;
                channellabel[2]=channellabel3;
                channellabel[3]=channellabel4;
                channellabel[4]=channellabel5;
                channellabel[5]=channellabel6;
                channellabel[6]=channellabel7;
                channellabel[7]=channellabel8;
                
                minimastereq[0]=minimastereq1;
                minimastereq[1]=minimastereq2;
                minimastereq[2]=minimastereq3;
                minimastereq[3]=minimastereq4;
                minimastereq[4]=minimastereq5;
                minimastereq[5]=minimastereq6;
                minimastereq[6]=minimastereq7;
                minimastereq[7]=minimastereq8;
                
                minimasterdelay[0]=minimasterdelay1;
                minimasterdelay[1]=minimasterdelay2;
                minimasterdelay[2]=minimasterdelay3;
                minimasterdelay[3]=minimasterdelay4;
                minimasterdelay[4]=minimasterdelay5;
                minimasterdelay[5]=minimasterdelay6;
                minimasterdelay[6]=minimasterdelay7;
                minimasterdelay[7]=minimasterdelay8;
                
                // Gives the shared device object to the three groups filled so far: routing,
                // master delay and master EQ.
                for(i=0;i<8;i++)
                {
                    minirouting[i].globaldevicedata=minimasterdelay[i].globaldevicedata=minimastereq[i].globaldevicedata=globaldevicedata;
                }

                minichanneleq[0]=minichanneleq1;
                minichanneleq[1]=minichanneleq2;
                minichanneleq[2]=minichanneleq3;
                minichanneleq[3]=minichanneleq4;
                minichanneleq[4]=minichanneleq5;
                minichanneleq[5]=minichanneleq6;
                minichanneleq[6]=minichanneleq7;
                minichanneleq[7]=minichanneleq8;

                minilinearrayeq[0]=minilinearrayeq1;
                minilinearrayeq[1]=minilinearrayeq2;
                minilinearrayeq[2]=minilinearrayeq3;
                minilinearrayeq[3]=minilinearrayeq4;
                minilinearrayeq[4]=minilinearrayeq5;
                minilinearrayeq[5]=minilinearrayeq6;
                minilinearrayeq[6]=minilinearrayeq7;
                minilinearrayeq[7]=minilinearrayeq8;

                minioutputdelay[0]=minioutputdelay1;
                minioutputdelay[1]=minioutputdelay2;
                minioutputdelay[2]=minioutputdelay3;
                minioutputdelay[3]=minioutputdelay4;
                minioutputdelay[4]=minioutputdelay5;
                minioutputdelay[5]=minioutputdelay6;
                minioutputdelay[6]=minioutputdelay7;
                minioutputdelay[7]=minioutputdelay8;

                minilinearraydelay[0]=minilinearraydelay1;
                minilinearraydelay[1]=minilinearraydelay2;
                minilinearraydelay[2]=minilinearraydelay3;
                minilinearraydelay[3]=minilinearraydelay4;
                minilinearraydelay[4]=minilinearraydelay5;
                minilinearraydelay[5]=minilinearraydelay6;
                minilinearraydelay[6]=minilinearraydelay7;
                minilinearraydelay[7]=minilinearraydelay8;

                minifir[0]=minifir1;
                minifir[1]=minifir2;
                minifir[2]=minifir3;
                minifir[3]=minifir4;
                minifir[4]=minifir5;
                minifir[5]=minifir6;
                minifir[6]=minifir7;
                minifir[7]=minifir8;

                minixover[0]=minixover1;
                minixover[1]=minixover2;
                minixover[2]=minixover3;
                minixover[3]=minixover4;
                minixover[4]=minixover5;
                minixover[5]=minixover6;
                minixover[6]=minixover7;
                minixover[7]=minixover8;

                minimisc[0]=minimisc1;
                minimisc[1]=minimisc2;
                minimisc[2]=minimisc3;
                minimisc[3]=minimisc4;
                minimisc[4]=minimisc5;
                minimisc[5]=minimisc6;
                minimisc[6]=minimisc7;
                minimisc[7]=minimisc8;

                minidynamics[0]=minidynamics1;
                minidynamics[1]=minidynamics2;
                minidynamics[2]=minidynamics3;
                minidynamics[3]=minidynamics4;
                minidynamics[4]=minidynamics5;
                minidynamics[5]=minidynamics6;
                minidynamics[6]=minidynamics7;
                minidynamics[7]=minidynamics8;

                // Gives the same device object to the other eight groups, so every slot reads from
                // one shared instance.
                for(i=0;i<8;i++)
                {
                    minichanneleq[i].globaldevicedata=
                    minilinearrayeq[i].globaldevicedata=
                    minioutputdelay[i].globaldevicedata=
                    minilinearraydelay[i].globaldevicedata=
                    minifir[i].globaldevicedata=
                    minixover[i].globaldevicedata=
                    minimisc[i].globaldevicedata=
                    minidynamics[i].globaldevicedata=globaldevicedata;
                }

                // Set last, so events count as enabled only once all eleven arrays are wired.
                enable_events=true;
            }
        }
        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
        }
        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
        }
        #endregion

        /// <summary>
        /// Hides each slot at an index at or above the device's channel count. For nrofchannels 4,
        /// slots 4 to 7 are hidden in every group. A count of 0 hides nothing. This method only
        /// hides and never makes a slot visible again.
        /// </summary>
        public void setNrOfChannels()
        {
            Int32 i;
            
            for(i=0;i<8;i++)
            {
                if (globaldevicedata.nrofchannels>0 && i>=globaldevicedata.nrofchannels)
                {
                    minirouting[i].Visibility = Visibility.Hidden;
                    channellabel[i].Visibility = Visibility.Hidden;
                    minimasterdelay[i].Visibility = Visibility.Hidden;
                    minimastereq[i].Visibility = Visibility.Hidden;
                }
            }
        
            // Same test as the loop above, applied to the eight remaining slot groups.
            for(i=0;i<8;i++)
            {
                if (globaldevicedata.nrofchannels>0 && i>=globaldevicedata.nrofchannels)
                {
                    minichanneleq[i].Visibility = Visibility.Hidden;
                    minilinearrayeq[i].Visibility = Visibility.Hidden;
                    minioutputdelay[i].Visibility = Visibility.Hidden;
                    minilinearraydelay[i].Visibility = Visibility.Hidden;
                    minifir[i].Visibility = Visibility.Hidden;
                    minixover[i].Visibility = Visibility.Hidden;
                    minimisc[i].Visibility = Visibility.Hidden;
                    minidynamics[i].Visibility = Visibility.Hidden;
                }
            }
            
            // For tgx devices, the short channel labels fill both the channel label and the misc
            // slot caption. The loop runs to nrofchannels, so it expects that count to be at most
            // 8, the array length.
            if (globaldevicedata.tgx)
            {
                for (i = 0; i < globaldevicedata.nrofchannels; i++)
                {
                    channellabel[i].Content = globaldevicedata.tgxchannelshortlabel[i];
                    minimisc[i].Caption = globaldevicedata.tgxchannelshortlabel[i];
                }
            }
            else
            {
                // Non-tgx devices show the alarm preset label and its assign and unassign buttons.
                // This method does not touch them for tgx devices.
                alarmpresetlabel.Visibility = alarmpreset.Visibility = assignalarmuppreset.Visibility = unassignalarmpreset.Visibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// Writes the title to the text box and to the stored copy together, so a later Escape or
        /// LostFocus restores this new value rather than an older one.
        /// </summary>
        public void SetPresetTitle(String v)
        {
            presettitle.Text=globaldevicedata.presettitle=v;
        }

        /// <summary>
        /// Turns the stored preset numbers into labels: 0 to 19 give user presets U01 to U20, 20
        /// gives F01, and anything else shows "-". For example, loadedpreset 4 gives "U05" and 20
        /// gives "F01". Saving is allowed for a loaded user preset and blocked for F. The "-" case
        /// leaves the save button as it was.
        /// </summary>
        public void SetLoadedPreset(String v)
        {
            if(globaldevicedata.devicesetting.loadedpreset>=0 && globaldevicedata.devicesetting.loadedpreset<20)
            {
                loadedpreset.Content="U"+(globaldevicedata.devicesetting.loadedpreset+1).ToString("D2");
                savepreset.IsEnabled=true;
            }
            else if(globaldevicedata.devicesetting.loadedpreset>=20 && globaldevicedata.devicesetting.loadedpreset<21)
            {
                loadedpreset.Content="F"+(globaldevicedata.devicesetting.loadedpreset-20+1).ToString("D2");
                savepreset.IsEnabled=false;
            }
            else
            {
                loadedpreset.Content="-";
            }

            // The initial and alarm presets use the same numbering, but only the upper bounds are
            // tested here.
            if(globaldevicedata.devicesetting.initialpreset<20)
            {
                initialpreset.Content="U"+(globaldevicedata.devicesetting.initialpreset+1).ToString("D2");
            }
            else if(globaldevicedata.devicesetting.initialpreset<21)
            {
                initialpreset.Content="F"+(globaldevicedata.devicesetting.initialpreset-20+1).ToString("D2");
            }
            else
            {
                initialpreset.Content="-";
            }

            if(globaldevicedata.devicesetting.alarmpreset<20)
            {
                alarmpreset.Content="U"+(globaldevicedata.devicesetting.alarmpreset+1).ToString("D2");
            }
            else if(globaldevicedata.devicesetting.alarmpreset<21)
            {
                alarmpreset.Content="F"+(globaldevicedata.devicesetting.alarmpreset-20+1).ToString("D2");
            }
            else
            {
                alarmpreset.Content="-";
            }
        }
        
        /// <summary>
        /// Clears enable_events while setting the checkbox, so the checkbox events raised by this
        /// assignment happen while it is false. It always ends true, even if it was false before
        /// the call.
        /// </summary>
        public void DirtyFlag(Boolean v)
        {
            enable_events=false;
            dirtyflag.IsChecked=v;
            enable_events=true;
        }

        public void SetStateFlags()
        {
            // Assigns only when the enabled state differs from what the online state calls for.
            // For example, with online 1 and the button disabled, the two sides are both false, so
            // the button is enabled. Every routing slot is refreshed afterwards.
            if((globaldevicedata.supervision.online==0)==protectpreset.IsEnabled) protectpreset.IsEnabled=(globaldevicedata.supervision.online!=0);
            for(Int32 i=0;i<8;i++) minirouting[i].Update();
        }

        public void SetDeviceSettingsParameter()
        {
            // Refreshes all eight routing slots, which hold the same device object.
            for(Int32 i=0;i<8;i++) minirouting[i].Update();
        }

        public void SetSelectionParameter(Int32 c)
        {
            // Refreshes only channel c's routing slot. A value of 8 or more is ignored.
            if (c < 8) minirouting[c].Update();
        }

        #region Mouse Events

        private void mastereq_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
            // Sizes the preview rectangle to a third of this control's current size. For example,
            // 900x600 gives 300x200.
            r.Height=this.ActualHeight/3;
            r.Width=this.ActualWidth/3;
        }
        
        private void mastereq_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Clicking a section area selects the matching toggle in the main window. It does not
            // hide this view or open a dialog.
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
        /// Each slot's Tag must hold a numeric string, which is parsed as the channel index passed
        /// to the dialog. Before opening the master EQ dialog for that channel, the handler records
        /// the button name in dspdialog and hides this view.
        /// </summary>
        private void minimastereq_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniEQControl p = sender as MiniEQControl;
            int i = int.Parse(p.Tag.ToString());
            
            globaldevicedata.mainwindow.mastereqbtn.IsChecked = true;
            globaldevicedata.mainwindow.dspdialog=globaldevicedata.mainwindow.mastereqbtn.Name;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowMasterEQDialog(i);
        }

        /// <summary>
        /// Also records dspdialog, like the master EQ handler. The input routing dialog is opened
        /// without a channel index.
        /// </summary>
        private void minirouting_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniRoutingControl p = sender as MiniRoutingControl;
            int i = int.Parse(p.Tag.ToString());
            
            globaldevicedata.mainwindow.inputbtn.IsChecked = true;
            globaldevicedata.mainwindow.dspdialog=globaldevicedata.mainwindow.inputbtn.Name;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowInputRoutingDialog();
        }

        /// <summary>
        /// The array EQ and the later slot handlers follow the same pattern but do not set
        /// dspdialog: check the toggle, hide this view, then open the dialog for the channel in the
        /// Tag.
        /// </summary>
        private void minilinearrayeq_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniEQControl p = sender as MiniEQControl;
            int i = int.Parse(p.Tag.ToString());
            
            globaldevicedata.mainwindow.linearrayeqbtn.IsChecked = true;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowArrayEQDialog(i);
        }
        
        /// <summary>
        /// Opens the speaker EQ dialog for the channel taken from the clicked slot's Tag.
        /// </summary>
        private void minichanneleq_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniEQControl p = sender as MiniEQControl;
            int i = int.Parse(p.Tag.ToString());
            
            globaldevicedata.mainwindow.channeleqbtn.IsChecked = true;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowSpeakerEQDialog(i);
        }

        /// <summary>
        /// Opens the master delay dialog for the channel taken from the slot's Tag.
        /// </summary>
        private void minimasterdelay_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniDelayControl p = sender as MiniDelayControl;
            int i = int.Parse(p.Tag.ToString());
            
            globaldevicedata.mainwindow.masterdelaybtn.IsChecked = true;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowMasterDelayDialog(i);
        }

        /// <summary>
        /// The sender is a MiniArrayDelayControl, not a MiniDelayControl. A slot of another type
        /// would make p null.
        /// </summary>
        private void minilinearraydelay_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniArrayDelayControl p = sender as MiniArrayDelayControl;
            int i = int.Parse(p.Tag.ToString());
            
            globaldevicedata.mainwindow.linearraydelaybtn.IsChecked = true;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowArrayDelayDialog(i);
        }

        /// <summary>
        /// Output delay slots open the speaker delay dialog for their channel.
        /// </summary>
        private void minioutputdelay_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniDelayControl p = sender as MiniDelayControl;
            int i = int.Parse(p.Tag.ToString());
            
            globaldevicedata.mainwindow.outputdelaybtn.IsChecked = true;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowSpeakerDelayDialog(i);
        }

        /// <summary>
        /// Opens the crossover dialog for the channel taken from the Tag.
        /// </summary>
        private void minixover_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniXOverControl p = sender as MiniXOverControl;
            int i = int.Parse(p.Tag.ToString());
            
            globaldevicedata.mainwindow.xoverbtn.IsChecked = true;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowXOverDialog(i);
        }

        /// <summary>
        /// Opens the FIR dialog for the channel taken from the Tag.
        /// </summary>
        private void minifir_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniFirControl p = sender as MiniFirControl;
            int i = int.Parse(p.Tag.ToString());
            
            globaldevicedata.mainwindow.firbtn.IsChecked = true;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowFIRDialog(i);
        }

        /// <summary>
        /// Opens the dynamics dialog for the channel taken from the Tag.
        /// </summary>
        private void minidynamics_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            MiniDynamicsControl p = sender as MiniDynamicsControl;
            int i = int.Parse(p.Tag.ToString());
            
            globaldevicedata.mainwindow.dynamicsbtn.IsChecked = true;
            this.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.ShowDynamicsDialog(i);
        }
        #endregion

        #region Data access

        /// <summary>
        /// Callback handed to LoadPresetSelection for recall. A modal Yes/No prompt that defaults
        /// to No guards the load, and any answer other than Yes sends nothing. The preset name p is
        /// NUL-terminated before the ANSI marshal. A zero handle means no device, and the command
        /// is skipped silently.
        /// </summary>
        private void LoadPreset(LoadPresetSelection sender, String p, ref Label l, Int32 tag)
        {
            if(MessageBox.Show("Be aware that loading a program that does not fit to the connected loudspeakers may damage them!\nAlso be aware that the actual data will be lost if they have not been stored, yet!\n\nAre you sure you want to proceed?", "Preset Recall", MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No)==MessageBoxResult.Yes)
            {
                p=p+"\0";
                if(globaldevicedata.hdev!=0L)
                {
                    fnPtrCommand(globaldevicedata.hdev, CMD.LOADPRESET, 0, 0, p);
                }
            }
        }
        /// <summary>
        /// Callback for storing. The caller's label is set to the current preset title before the
        /// save command is sent. When there is no device handle, both steps are skipped.
        /// </summary>
        private void SavePreset(LoadPresetSelection sender, String p, ref Label l, Int32 tag)
        {
            p=p+"\0";
            if(globaldevicedata.hdev!=0L)
            {
                l.Content=globaldevicedata.presettitle;
                fnPtrCommand(globaldevicedata.hdev, CMD.SAVEPRESET, 0, 0, p);
            }
        }
        /// <summary>
        /// Callback for the initial-preset dialog. It sends the chosen preset name with a trailing
        /// NUL.
        /// </summary>
        private void InitialPreset(LoadPresetSelection sender, String p, ref Label l, Int32 tag)
        {
            p=p+"\0";
            if(globaldevicedata.hdev!=0L)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.INITIALPRESET, 0, 0, p);
            }
        }
        /// <summary>
        /// Callback for the alarm-preset dialog, using the same NUL-terminated string form.
        /// </summary>
        private void AlarmPreset(LoadPresetSelection sender, String p, ref Label l, Int32 tag)
        {
            p=p+"\0";
            if(globaldevicedata.hdev!=0L)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.ALARMPRESET, 0, 0, p);
            }
        }
        #endregion

        #region Preset controls
        /// <summary>
        /// Saves straight to the slot shown in the loaded-preset label, so the label text, for
        /// example "U05", becomes the target name with no dialog.
        /// </summary>
        private void store_Click(object sender, RoutedEventArgs e)
        {
            String s;
            
            s=loadedpreset.Content.ToString()+"\0";

            if(globaldevicedata.hdev!=0L)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.SAVEPRESET, 0, 0, s);
            }
        }
        
        /// <summary>
        /// A button Tag of 0 means recall; any other value means store. The first letter of the
        /// loaded-preset label picks the starting radio, and "-" falls to f. Each branch then
        /// overrides that choice: recall checks f, and store checks u.
        /// </summary>
        private void storeas_recall_Click(object sender, RoutedEventArgs e)
        {
            int i = int.Parse((sender as Button).Tag.ToString());
            LoadPresetSelection d;
            
            d = new LoadPresetSelection();
            if(loadedpreset.Content.ToString()[0]=='U')
            {
                d.u.IsChecked=true;
                d.f.IsChecked=false;
            }
            else
            {
                d.u.IsChecked=false;
                d.f.IsChecked=true;
            }
            d.Owner = globaldevicedata.mainwindow;
            d.globaldevicedata=globaldevicedata;
            d.ShowInTaskbar=false;
            if(i==0)
            {
                d.Title="Recall Preset ...";
                d.Preset=new LoadPresetSelection.DelegateFunction(this.LoadPreset);
                d.f.IsChecked=true;
                d.SetButtons(0);
                d.f.Visibility=Visibility.Visible;
                d.u.Visibility=Visibility.Visible;
                d.l.Visibility=Visibility.Hidden;
            }
            else
            {
                d.Title="Store Preset ...";
                d.Preset=new LoadPresetSelection.DelegateFunction(this.SavePreset);
                d.u.IsChecked=true;
                d.SetButtons(1);
                // When storing, the u/f choice is hidden and l is shown unless the left Windows
                // key is held down. Holding it keeps both choices visible.
                if((Keyboard.GetKeyStates(Key.LWin) & KeyStates.Down)==0)
                {
                    d.f.Visibility=Visibility.Hidden;
                    d.u.Visibility=Visibility.Hidden;
                    d.l.Visibility=Visibility.Visible;
                }
            }
            Point p;
            // The mouse position relative to the owner, plus the owner's Left and Top, places the
            // dialog 50 px right of and below the pointer. For example, a pointer at (100,40) over
            // an owner at (200,300) puts the dialog at (350,390).
            p = Mouse.GetPosition(d.Owner);
            d.Left = (p.X+d.Owner.Left)+50;
            d.Top = (p.Y+d.Owner.Top)+50;
            // Shares the owner's resources so the dialog picks up the same styles. ShowDialog
            // blocks until it closes.
            d.Resources=d.Owner.Resources;
            d.ShowDialog();
        }
        
        /// <summary>
        /// Swallows commas so they never reach the title. Return or Tab commits the text to the
        /// stored title and sends it to the device. Escape reverts to the stored title. All other
        /// keys pass through.
        /// </summary>
        private void presettitle_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if(e.Key==Key.OemComma)
            {
                e.Handled=true;
            }
            else if (e.Key==Key.Return || e.Key == Key.Tab)
            {
                e.Handled=true;
                globaldevicedata.presettitle=presettitle.Text;
                if(globaldevicedata.hdev!=0L)
                {
                    fnPtrCommand(globaldevicedata.hdev, CMD.PRESETTITLE, 0, 0, globaldevicedata.presettitle);
                }
            }
            else if(e.Key==Key.Escape)
            {
                e.Handled=true;
                presettitle.Text=globaldevicedata.presettitle;
            }
        }
        
        /// <summary>
        /// Leaving the field restores the stored title, so an edit not committed with Return or Tab
        /// is dropped.
        /// </summary>
        private void presettitle_LostFocus(object sender, RoutedEventArgs e)
        {
            presettitle.Text=globaldevicedata.presettitle;
        }

        /// <summary>
        /// The routed event carries the new loaded-preset text, which replaces the label directly.
        /// </summary>
        private void UserControl_LoadPresetSelectionParameter(object sender, RoutedEventArgs e)
        {
            LoadPresetEventArgs arg=(object) e as LoadPresetEventArgs;
            
            loadedpreset.Content=arg.loadpreset;
        }

        /// <summary>
        /// Import and export send a null pointer and pass no data from this side.
        /// </summary>
        private void importpreset_Click(object sender, RoutedEventArgs e)
        {
            if (globaldevicedata.hdev != 0L)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.IMPORTPRESET, 0, 0, IntPtr.Zero);
            }
        }

        private void exportpreset_Click(object sender, RoutedEventArgs e)
        {
            if (globaldevicedata.hdev != 0L)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.EXPORTPRESET, 0, 0, IntPtr.Zero);
            }
        }

        /// <summary>
        /// Routed commands owned by this type. Copy can always execute. Paste can execute only
        /// while the clipboard holds data under the format name that copypreset_Click writes.
        /// </summary>
        public static RoutedCommand CopyPresetCommand = new RoutedCommand("CopyPresetCommand", typeof(SignalFlowWindow));
        public static RoutedCommand PastePresetCommand = new RoutedCommand("PastePresetCommand", typeof(SignalFlowWindow));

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

        public void PastePresetCommandCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = (Clipboard.ContainsData("TGXPRESETDATA"));
        }

        /// <summary>
        /// Only marks the command handled. The clipboard transfer itself is done in
        /// pastepreset_Click.
        /// </summary>
        public void PastePresetCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// Reads the clipboard stream that copypreset_Click stored. Both methods take the byte
        /// count from Marshal.SizeOf of the same struct type, so they agree on the length. The
        /// bytes are copied into unmanaged memory and passed to the device as a pointer.
        /// </summary>
        private void pastepreset_Click(object sender, RoutedEventArgs e)
        {
            MemoryStream memstream = (MemoryStream) Clipboard.GetData("TGXPRESETDATA");
            MDEVICEPRESET preset;
            int i = Marshal.SizeOf(new MDEVICEPRESET() {size=73220});
            byte[] srcbuf = new byte[i];
            memstream.Read(srcbuf, 0, i);

            IntPtr intPtr = Marshal.AllocHGlobal(i);

            Marshal.Copy(srcbuf, 0, intPtr, i);
            preset = (MDEVICEPRESET)Marshal.PtrToStructure(intPtr, typeof(MDEVICEPRESET));
            
            if (globaldevicedata.hdev != 0L)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.PASTEPRESET, 0, 0, intPtr);
            }
            // The unmanaged buffer is released right after the native call returns, whether or not
            // a device was connected.
            Marshal.FreeHGlobal(intPtr);
        }

        /// <summary>
        /// Allocates a struct with a 73220-byte data array and the matching size field, then
        /// marshals it into unmanaged memory. The native COPYPRESET command writes into that
        /// buffer. The raw bytes are then copied out to a stream on the clipboard.
        /// </summary>
        private void copypreset_Click(object sender, RoutedEventArgs e)
        {
            MDEVICEPRESET mdevpreset;
            byte[] dstbuf;

            mdevpreset=new MDEVICEPRESET();
            mdevpreset.data = new byte[73220];
            mdevpreset.size = 73220;

            int size = Marshal.SizeOf(mdevpreset);

            // Both managed and unmanaged buffers required.
            IntPtr ptr = Marshal.AllocHGlobal(size);

            // Copy the struct to unmanaged memory.
            Marshal.StructureToPtr(mdevpreset, ptr, false);

            // With no device handle, the marshaled struct is still placed on the clipboard without
            // the native call filling it.
            if (globaldevicedata.hdev != 0L)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.COPYPRESET, 0, 0, ptr);
            }

            dstbuf = new byte[size];
            MemoryStream memStream = new MemoryStream(size);
            Marshal.Copy(ptr, dstbuf, 0, size);
            memStream.Write(dstbuf, 0, size);
            // Stores the stream under the custom format name that PastePresetCommandCanExecute and
            // pastepreset_Click look for. The unmanaged copy is freed after the managed bytes have
            // been taken.
            Clipboard.SetData("TGXPRESETDATA",memStream);
            Marshal.FreeHGlobal(ptr);
        }

        /// <summary>
        /// Opens the preset chooser to pick the initial preset. Its callback InitialPreset sends
        /// the choice, and the dialog is placed near the pointer in the same way as for recall.
        /// </summary>
        private void assign_Click(object sender, RoutedEventArgs e)
        {
            int i = int.Parse((sender as Button).Tag.ToString());
            LoadPresetSelection d;
            
            d = new LoadPresetSelection();
            if(loadedpreset.Content.ToString()[0]=='U')
            {
                d.u.IsChecked=true;
                d.f.IsChecked=false;
            }
            else
            {
                d.u.IsChecked=false;
                d.f.IsChecked=true;
            }
            d.Owner = globaldevicedata.mainwindow;
            d.globaldevicedata=globaldevicedata;
            d.ShowInTaskbar=false;
            d.Title="Set Initial Preset ...";
            d.Preset=new LoadPresetSelection.DelegateFunction(this.InitialPreset);
            d.f.IsChecked=true;
            d.SetButtons(0);
            Point p;
            p = Mouse.GetPosition(d.Owner);
            d.Left = (p.X+d.Owner.Left)+50;
            d.Top = (p.Y+d.Owner.Top)+50;
            d.Resources=d.Owner.Resources;
            d.ShowDialog();
        }
        
        /// <summary>
        /// Sends the name "NONE" as the initial preset.
        /// </summary>
        private void unassign_Click(object sender, RoutedEventArgs e)
        {
            int i = int.Parse((sender as Button).Tag.ToString());
            String s;
            
            s="NONE\0";
            if(globaldevicedata.hdev!=0L)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.INITIALPRESET, 0, 0, s);
            }
        }

        /// <summary>
        /// Starts the dialog's timer before ShowDialog, because ShowDialog blocks until the dialog
        /// closes.
        /// </summary>
        private void protect_Click(object sender, RoutedEventArgs e)
        {
            ProtectUserpresetDialog d;
            
            d = new ProtectUserpresetDialog();
            d.Owner = globaldevicedata.mainwindow;
            d.globaldevicedata=globaldevicedata;
            d.ShowInTaskbar=false;
            d.StartTimer();
            d.Resources=d.Owner.Resources;
            d.ShowDialog();
        }

        /// <summary>
        /// Same chooser setup as the initial preset, but the choice goes to AlarmPreset.
        /// </summary>
        private void assignalarmpreset_Click(object sender, RoutedEventArgs e)
        {
            int i = int.Parse((sender as Button).Tag.ToString());
            LoadPresetSelection d;
            
            d = new LoadPresetSelection();
            if(loadedpreset.Content.ToString()[0]=='U')
            {
                d.u.IsChecked=true;
                d.f.IsChecked=false;
            }
            else
            {
                d.u.IsChecked=false;
                d.f.IsChecked=true;
            }
            d.Owner = globaldevicedata.mainwindow;
            d.globaldevicedata=globaldevicedata;
            d.ShowInTaskbar=false;
            d.Title="Set Alarm Preset ...";
            d.Preset=new LoadPresetSelection.DelegateFunction(this.AlarmPreset);
            d.f.IsChecked=true;
            d.SetButtons(0);
            Point p;
            p = Mouse.GetPosition(d.Owner);
            d.Left = (p.X+d.Owner.Left)+50;
            d.Top = (p.Y+d.Owner.Top)+50;
            d.Resources=d.Owner.Resources;
            d.ShowDialog();
        }
        
        /// <summary>
        /// Sends "NONE" as the alarm preset.
        /// </summary>
        private void unassignalarmpreset_Click(object sender, RoutedEventArgs e)
        {
            int i = int.Parse((sender as Button).Tag.ToString());
            String s;
            
            s="NONE\0";
            if(globaldevicedata.hdev!=0L)
            {
                fnPtrCommand(globaldevicedata.hdev, CMD.ALARMPRESET, 0, 0, s);
            }
        }
        #endregion
    }
}
