/*
 * Main WPF window of a DSP controller UI. It creates one shared device-data object and hands it to
 * every child view, and gives the views that draw curves the shared bode plot and filter bank. It
 * then switches which section view is visible as the user picks one. Per-device UI state lives in
 * a key=value text file under the executable's Temp folder: LoadSettings reads it, Window_Loaded
 * applies the saved tab and section, and Window_Unloaded writes it back. Initialize sees the debug
 * flag only if LoadSettings ran first. SetupScaling builds shared transforms that
 * MainWindow_SizeChanged rescales to the client size, and a window hook unloads the native device
 * handle when the window goes away.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;
using System.Windows.Interop;
using System.Windows.Media;
using QuasaRel;


namespace SolreNor
{
    /// <summary>
    /// Interaction logic for Main.xaml
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]                  
    public partial class Main : System.Windows.Window    
    {
        /// <summary>
        /// Sequential layout with Pack = 1, so when marshalled the fields follow each other in
        /// declaration order with no padding between them.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public struct EQ
        {
            public bool bypass;
            public DSP.FILTERTYPES type;
            public float freq;
            public float gain;
            public float quality;
            public DSP.SLOPE_TYPES slope;
        }

        /// <summary>
        /// Same packed sequential layout as EQ, holding a bypass flag, a delay amount and its unit.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public struct DELAY
        {
            public bool bypass;
            public float delayvalue;
            public DSP.DELAYUNIT unit;
        }

#region unmanaged section
		/// <summary>
		/// Four ints in the order of the Win32 RECT structure, so GetClientRect can fill it; for a
		/// client rectangle Left and Top are zero, and Right and Bottom give the width and height.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct MRECT
		{
			public int Left;
			public int Top;
			public int Right;
			public int Bottom;
		}

		IntPtr hwndParent;
		[DllImport("user32.dll")]
		public static extern bool GetClientRect(IntPtr hWnd, out MRECT lpRect);
#endregion

        /// <summary>
        /// The section view currently shown. Every Show method hides it first and then replaces it
        /// with its own view, so only one section view is visible at a time. It is null until the
        /// first view is shown.
        /// </summary>
        public System.Windows.UIElement dialog;

        /// <summary>
        /// Reference client size in device pixels, computed once by SetupScaling. Only Right and
        /// Bottom are set, and MainWindow_SizeChanged divides the live client size by them.
        /// </summary>
        MRECT rcOrg;
        /// <summary>
        /// st is placed in both transform groups, so one scale change resizes the tab control and
        /// the bode plot together; tt only shifts the bode plot.
        /// </summary>
        private ScaleTransform st;
        private RotateTransform rt;
        private TranslateTransform tt;
        private TransformGroup mtg;
        private TransformGroup btg;

        public DSPControllerUI.GPIO gpiowindow;
        public DSPControllerUI.StateFlags stateflagswindow;    // ="Globalmask"
        public DSPControllerUI.WarningMaskStateFlags warningmaskstateflagswindow;  //="Warningmask"
        public DSPControllerUI.StfInvertFlags stfinvertwindow; //="Invertmask"

        public MRECT rcHostrect;
		public string dspdialog;
		public string devicedialog;
		/// <summary>
		/// Set only by LoadSettings when a debug marker file exists. It lets AddTabs add the GPIO
		/// tab on TGX devices and the three mask tabs.
		/// </summary>
		private bool	secrets;
        /// <summary>
        /// Single device-state object created in the constructor and handed to every child view, so
        /// all views read and write the same data.
        /// </summary>
        public DSPControllerUI.DEVICE globaldevicedata;
		public IntPtr UnmanagedTGXRemoteAmpsUI;
		[DllImport(@"TGXRemoteAmpsUI.dll")]       
		public static extern void fnUnLoad(IntPtr hWnd);

        [DllImport("User32.dll")]    
        private static extern IntPtr GetDC(HandleRef hwnd);
 
        /// <summary>
        /// This DLLImport is used to get the DPI settings of the System.
        /// The information is acquired from gdi32.dll
        /// </summary>
        [DllImport("Gdi32.dll")]   
        private static extern int GetDeviceCaps(HandleRef hDC, int index);
 
        /// <summary>
        /// This DLLImport will release the device context in the unmanaged code.
        /// </summary>
        [DllImport("User32.dll")]    
        private static extern bool ReleaseDC(HandleRef hwnd, HandleRef dc);
 
        /// <summary>
        /// FindCheckBox() method will find the check-box that has been passed as a string, in all the available 
        /// children of the grid.
        /// </summary>
        public static System.Windows.Controls.CheckBox
                             FindCheckBox(System.Windows.DependencyObject window, string tag)
        {
            // Searches only the direct visual children of the given object, not deeper levels. It
            // returns the first CheckBox whose Tag text equals tag, or null when nothing matches
            // or the object has no children.
            int count = System.Windows.Media.VisualTreeHelper.GetChildrenCount(window);
            for (int i = 0; i < count; i++)
            {
                var child = System.Windows.Media.VisualTreeHelper.GetChild(window, i)
                                                        as System.Windows.Controls.CheckBox;
                if (child != null && child.Tag != null && child.Tag.ToString() == tag)
                {
                    return (child as System.Windows.Controls.CheckBox);
                }
            }
            return null;
        }
 
        readonly System.Text.StringBuilder sb = new System.Text.StringBuilder();

        public Main()
        {
			// globaldevicedata is created and linked back to this window before
			// InitializeComponent. The wiring below needs the named child views that
			// InitializeComponent creates, so it has to come after that call.
			globaldevicedata = new DSPControllerUI.DEVICE();
			globaldevicedata.mainwindow = this;			
			InitializeComponent();
			
			// Views that draw curves also get the shared bodeplot, and the EQ views get the shared
			// eqfilterbank, so they all draw into the same two controls.
			bodeplot.globaldevicedata = this.globaldevicedata;

			configurationwindow.globaldevicedata = this.globaldevicedata;
			// The configuration record is passed by ref into the configuration view's
			// SetParameter.
			configurationwindow.SetParameter(ref globaldevicedata.configuration );

			signalflowwindow.globaldevicedata = this.globaldevicedata;

			mastereqwindow.globaldevicedata = this.globaldevicedata;
			mastereqwindow.bodeplot = this.bodeplot;
			mastereqwindow.eqfilterbank = this.eqfilterbank;

			channeleqwindow.globaldevicedata = this.globaldevicedata;
			channeleqwindow.bodeplot = this.bodeplot;
			channeleqwindow.eqfilterbank = this.eqfilterbank;
			
			linearrayeqwindow.globaldevicedata = this.globaldevicedata;
			linearrayeqwindow.bodeplot = this.bodeplot;
			linearrayeqwindow.eqfilterbank = this.eqfilterbank;
			
			masterdelaywindow.globaldevicedata = this.globaldevicedata;
			masterdelaywindow.bodeplot = this.bodeplot;

			linearraydelaywindow.globaldevicedata = this.globaldevicedata;
			linearraydelaywindow.bodeplot = this.bodeplot;

			outputdelaywindow.globaldevicedata = this.globaldevicedata;
			outputdelaywindow.bodeplot = this.bodeplot;

			xoverwindow.globaldevicedata = this.globaldevicedata;
			xoverwindow.bodeplot = this.bodeplot;

			firwindow.globaldevicedata = this.globaldevicedata;
			firwindow.bodeplot = this.bodeplot;

			dynamicswindow.globaldevicedata = this.globaldevicedata;
			dynamicswindow.globaldevicedata = this.globaldevicedata;

			speakerwindow.globaldevicedata = this.globaldevicedata;
			speakerwindow.bodeplot = this.bodeplot;

			loadwindow.globaldevicedata = this.globaldevicedata;

			supervisionwindow.globaldevicedata = this.globaldevicedata;

			omneowindow.globaldevicedata = this.globaldevicedata;

			inputroutingwindow.globaldevicedata = this.globaldevicedata;

            // Selects the output section as the starting view. Setting IsChecked does not raise
            // Click, so Click is raised explicitly to run the button's handler. Window_Loaded
            // later switches to the saved section if it finds one.
            System.Windows.Controls.RadioButton btn = (System.Windows.Controls.RadioButton)this.FindName("outputbtn");

			if(btn != null)
			{
				btn.IsChecked = true;
				btn.RaiseEvent(new System.Windows.RoutedEventArgs(System.Windows.Controls.Primitives.ButtonBase.ClickEvent));
			}
		}

        /// <summary>
        /// Reads the per-device settings file line by line; DSLine.CLine splits each line into
        /// keyword and value, and unknown keywords are ignored. A missing file, or any exception
        /// outside the genvalue block, ends reading silently and leaves the remaining fields as
        /// they were.
        /// </summary>
        public void LoadSettings()
        {
		    // Location and position of DLL
		    String path = System.IO.Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName);
		    // Example: objectname "amp1" gives <exe folder>\Temp\amp1.ds, the same path
		    // Window_Unloaded writes to.
		    path = path + "\\Temp\\" + globaldevicedata.objectname + ".ds";

		    // Load setting from remote entity
		    System.IO.StreamReader sr = null;
		    try
		    {
		        sr = new System.IO.StreamReader(path);

		        while(!sr.EndOfStream)
		        {
			        // read a line
			        DSLine.CLine line = new DSLine.CLine(sr.ReadLine());
        			
                    // handle the keywords
                    if (line.GetKeyword() == "maindialog")
				        devicedialog = line.GetValue();
			        else if (line.GetKeyword() == "dspdialog")
				        dspdialog = line.GetValue();
			        else if (line.GetKeyword() == "hostrect")
			        {
				        // Window_Unloaded writes hostrect as left,top,widthxheight, so splitting
				        // on both ',' and 'x' yields four parts; "100,50,842x718" gives
				        // ["100","50","842","718"]. Only the first two are read here, and width
				        // and height keep the default values.
				        string[] values = line.GetValue().Split(',', 'x');
				        int nLeft = 20;
				        int nTop = 20;
				        int nWidth = 842;	// default width
				        int nHeight = 718;	// aspect ratio = 0.85 : 1
				        // A missing or non-numeric left or top value throws IndexOutOfRange or
				        // Format exceptions, both SystemException; the catch then resets all four
				        // values to the defaults.
				        try
				        {
					        nLeft = Convert.ToInt32(values[0]);
					        nTop = Convert.ToInt32(values[1]);
				        }
				        catch(SystemException)
				        {
					        nLeft = nTop = 20;
					        nWidth = 842;	// default width
					        nHeight = 718;	// aspect ratio = 0.85 : 1
				        }
				        // CalcRect may adjust all four values through ref. The result is stored as
				        // edges: left 100 and top 50 with 842x718 give Right 942 and Bottom 768.
				        QuasaRel.CheckWindowPosition.CalcRect(ref nLeft, ref nTop, ref nWidth, ref nHeight);
        				
				        rcHostrect.Left = nLeft;							// x pos of left/top border
				        rcHostrect.Top = nTop;								// y pos of left/top border
				        rcHostrect.Right = rcHostrect.Left + nWidth;		// length in x
				        rcHostrect.Bottom = rcHostrect.Top + nHeight;		// length in y
			        }
			        else if (line.GetKeyword() == "showref")		// only used together with input
			        {
				        // Needs at least two values. A value that is not "True" or "False" throws
				        // into the outer catch, which stops reading every later line of the file.
				        string[] values = line.GetValue().Split(',');
				        if(values.Count() > 1)
				        {
					        globaldevicedata.ui.showref[0] = Convert.ToBoolean(values[0]);
					        globaldevicedata.ui.showref[1] = Convert.ToBoolean(values[1]);
				        }
			        }
			        else if (line.GetKeyword() == "showmeas")		// only used together with input
			        {
				        string[] values = line.GetValue().Split(',');
				        if(values.Count() > 1)
				        {
					        globaldevicedata.ui.showmeas[0] = Convert.ToBoolean(values[0]);
					        globaldevicedata.ui.showmeas[1] = Convert.ToBoolean(values[1]);
				        }
			        }
			        else if (line.GetKeyword() == "genvalue")		// only used together with input
			        {
				        try
				        {
					        string[] values = line.GetValue().Split(',');
					        // Exactly eight values are required, otherwise the line is ignored. A
					        // bad value part way through keeps the entries already stored, and
					        // this local catch lets the rest of the file still be read.
					        if(values.Count() == 8)
					        {
						        for(int i = 0; i < 8; i++)
						        {
							        globaldevicedata.ui.genvalue[i] = Convert.ToInt32(values[i]);
						        }
					        }
				        }
				        catch(Exception)
				        {
				        }
			        }
			        else if (line.GetKeyword() == "range")			// only used together with meters
			        {
				        string[] values = line.GetValue().Split(',');
				        // Only the first value is used. A negative or non-numeric value throws
				        // into the outer catch and ends reading.
				        if(values.Count() > 0)
				        {
					        globaldevicedata.ui.range = Convert.ToUInt32(values[0]);
				        }
			        }
			        else if (line.GetKeyword() == "advanced")
			        {
				        globaldevicedata.advanced = Convert.ToBoolean(line.GetValue());
			        }
		        }
		        sr.Close();
		    }
		    catch (Exception)
		    {
		    }
		    finally
		    {
		        // sr is closed here as well, so the reader is released even when parsing threw
		        // before the Close inside the try.
		        if (sr != null)
		            sr.Close();
		    }
		    // "debug" file present - hidden functions are viewed
		    string path2 = System.IO.Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName);
		    path2 = path2 + "\\Temp\\debug";
		    // Only the marker file's presence matters, not its content. secrets is never reset to
		    // false here.
		    if(System.IO.File.Exists(path2))
		    {
			    // hidden functions show
			    secrets = true;
		    }
        }

        /// <summary>
        /// Adds the tabs; the hidden ones depend on secrets, which only LoadSettings sets.
        /// </summary>
        public void Initialize()
        {
	        AddTabs();
        }

        /// <summary>
        /// Scans the tab control for a tab headed "GPIO" and reports whether one exists. With
        /// remove set, it also removes that first match. Every item is cast to TabItem and its
        /// Header is read.
        /// </summary>
        bool FindGPIOTab(bool @remove = false)
        {
	        for (int i = 0; i < (globaldevicedata.mainwindow.tabcontrol.Items.Count); i++)
	        {
		        System.Windows.Controls.TabItem ti = globaldevicedata.mainwindow.tabcontrol.Items[i] as System.Windows.Controls.TabItem;
		        if (ti.Header.ToString() == "GPIO")
		        {
			        if (@remove)
			        {
				        globaldevicedata.mainwindow.tabcontrol.Items.RemoveAt(i);
			        }
			        return true;
		        }
	        }
	        return false;
        }

        private void AddTabs()
        {
            // An existing GPIO tab is found first, so repeated calls add at most one. The three
            // mask tabs below have no such check and are added again on every call while secrets
            // is set.
            if (!FindGPIOTab())
            {
                // gpio unsupported by TGX, but leave it for secrets
                if (globaldevicedata.tgx == false || secrets)
                {
                    System.Windows.Controls.TabItem ti = new System.Windows.Controls.TabItem();
                    ti.Header = "GPIO";
                    gpiowindow = new DSPControllerUI.GPIO();
                    gpiowindow.globaldevicedata = this.globaldevicedata;
                    ti.Content = gpiowindow;
                    globaldevicedata.mainwindow.tabcontrol.Items.Add(ti);
                }
            }
            // hidden tabs
            if (secrets == true)
            {
                System.Windows.Controls.TabItem ti = new System.Windows.Controls.TabItem();
                ti.Header = "Globalmask";
                stateflagswindow = new DSPControllerUI.StateFlags();
                stateflagswindow.globaldevicedata = this.globaldevicedata;
                ti.Content = stateflagswindow;
                globaldevicedata.mainwindow.tabcontrol.Items.Add(ti);

                ti = new System.Windows.Controls.TabItem();
                ti.Header = "Warningmask";
                warningmaskstateflagswindow = new DSPControllerUI.WarningMaskStateFlags();
                warningmaskstateflagswindow.globaldevicedata = this.globaldevicedata;
                ti.Content = warningmaskstateflagswindow;
                globaldevicedata.mainwindow.tabcontrol.Items.Add(ti);

                ti = new System.Windows.Controls.TabItem();
                ti.Header = "Invertmask";
                stfinvertwindow = new DSPControllerUI.StfInvertFlags();
                stfinvertwindow.globaldevicedata = this.globaldevicedata;
                ti.Content = stfinvertwindow;
                globaldevicedata.mainwindow.tabcontrol.Items.Add(ti);
            }
        }

        private void RemoveTabs()
        {
            // remove hidden tabs not to clutter the main dialog
            int i = 0;
            // The index only advances when nothing is removed, because RemoveAt moves the next
            // item into position i; advancing anyway would skip adjacent mask tabs. Every copy of
            // the three mask tabs is removed.
            while(i < globaldevicedata.mainwindow.tabcontrol.Items.Count)
            {
                System.Windows.Controls.TabItem ti = globaldevicedata.mainwindow.tabcontrol.Items[i] as System.Windows.Controls.TabItem;
                if(    ti.Header.ToString() == "Globalmask"
                    || ti.Header.ToString() == "Warningmask"
                    || ti.Header.ToString() == "Invertmask"
                      )
                {
                    globaldevicedata.mainwindow.tabcontrol.Items.RemoveAt(i);
                }
                else
                {
                    i++;
                }
            }
            // On TGX devices only the first GPIO tab is removed, then the loop stops.
            if(globaldevicedata.tgx)
            {
                // remove GPIO tab for TGX DSP
                for (i = 0; i < (globaldevicedata.mainwindow.tabcontrol.Items.Count); i++)
                {
                    System.Windows.Controls.TabItem ti = globaldevicedata.mainwindow.tabcontrol.Items[i] as System.Windows.Controls.TabItem;
                    if (ti.Header.ToString() == "GPIO")
                    {
                        globaldevicedata.mainwindow.tabcontrol.Items.RemoveAt(i);
                        break;
                    }
                }
            }
        }


		private void Window_Loaded(object sender, System.Windows.RoutedEventArgs e)
		{
			// Restores the section saved in dspdialog by looking up a control with that name;
			// raising Click runs its handler as if the user had picked it. If no control has that
			// name, the constructor's default section stays.
			System.Windows.Controls.RadioButton btn = (System.Windows.Controls.RadioButton)this.FindName(dspdialog);
			if(btn != null)
			{
				btn.IsChecked = true;
				btn.RaiseEvent(new System.Windows.RoutedEventArgs(System.Windows.Controls.Primitives.ButtonBase.ClickEvent));
			}

			// Convert.ToInt32 returns 0 for a null string, so without a loaded settings file the
			// first tab is selected.
			tabcontrol.SelectedIndex = Convert.ToInt32( devicedialog );

            // create a HwndSource instance of that window
            HwndSource source = HwndSource.FromHwnd(new WindowInteropHelper(this).Handle);
            // add a callback hook of this window, which WDM receives message through.
            source.AddHook(new HwndSourceHook(WndProc));
		}

		private void Window_Closed(object sender, EventArgs e)
		{
			// Unloads the native side for the current device handle, then calls Close.
			fnUnLoad( (IntPtr)globaldevicedata.hdev );
			Close();
		}

        private void Window_Unloaded(object sender, System.Windows.RoutedEventArgs e)
        {
			// Get the location and position of our executing module
			String path = System.IO.Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName);
			// Writes the same keys LoadSettings reads and overwrites the file. hostrect uses the
			// window position and its actual size, truncated to int. Any error, such as a missing
			// Temp folder, is discarded and nothing is saved.
			path = path + "\\Temp\\" + globaldevicedata.objectname + ".ds";
			try
			{
				System.IO.StreamWriter sw = new System.IO.StreamWriter(path);
				sw.WriteLine("maindialog=" + tabcontrol.SelectedIndex.ToString());	// TabIndex
				sw.WriteLine("dspdialog=" + dspdialog);	// tabname (default tabname)
				sw.WriteLine("hostrect=" + ((int)Left).ToString() + "," + ((int)Top).ToString() + "," + 
					((int)this.ActualWidth).ToString() + "x" + ((int)this.ActualHeight).ToString());
                sw.WriteLine("showref=" + globaldevicedata.ui.showref[0].ToString()+ ","+ globaldevicedata.ui.showref[1].ToString ());	// display toggle (used for Input dialog)
                sw.WriteLine("showmeas=" + globaldevicedata.ui.showmeas[0].ToString() + "," + globaldevicedata.ui.showmeas[1].ToString());	// display toggle (used for Input dialog)
				sw.WriteLine("range=" +  globaldevicedata.ui.range);				// PPM/dB (used for Input dialog)
				sw.WriteLine("advanced=" + globaldevicedata.advanced);
				// Builds "genvalue=" followed by the eight values joined by commas, for example
				// "genvalue=0,0,0,0,0,0,0,0", which is the exact count LoadSettings accepts.
				string rowline = "genvalue=";
				for(int i = 0; i < 8; i++)
				{
					rowline += globaldevicedata.ui.genvalue[i].ToString();
					if(i<7) 
						rowline += "," ;
				}
				sw.WriteLine(rowline);				// +/- (gen) (used for Input dialog)
				sw.Close();
			}
			catch
			{
			}
			GC.Collect();
			GC.WaitForFullGCComplete();
		}

        public static System.Windows.Media.Color GetChannelColor(int c)
        {
	        // Channels 0 to 7 each map to a fixed colour; any other index, such as 8 or -1, falls
	        // through to white.
	        switch(c)
	        {
		        case 0: return (Color.FromRgb(003, 254, 003 ) ) ;
		        case 1: return (Color.FromRgb(254, 159, 003 ) ) ;
		        case 2: return (Color.FromRgb(254, 003, 003 ) ) ;
		        case 3: return (Color.FromRgb(254, 254, 003 ) ) ;
		        case 4: return (Color.FromRgb(003, 254, 254 ) ) ;
		        case 5: return (Color.FromRgb(254, 003, 254 ) ) ;
		        case 6: return (Color.FromRgb(255, 174, 201)) ;
		        case 7: return (Color.FromRgb(0, 162, 232)) ;
		        default:break;
	        }
	        return (Color.FromRgb(255, 255, 255)) ; 
        }

        private void show_signalflow(object sender, System.Windows.RoutedEventArgs e)
        {
            // Stores the clicked control's name in dspdialog, so Window_Unloaded saves it and
            // Window_Loaded can look it up again. The signal flow view has no curve, so the shared
            // bode plot and filter bank are hidden.
            System.Windows.Controls.Control btn = sender as System.Windows.Controls.Control;
			dspdialog = btn.Name;
			
			if(dialog!=null)
				dialog.Visibility = System.Windows.Visibility.Hidden;
            dialog = this.signalflowwindow;
			this.signalflowwindow.Visibility = System.Windows.Visibility.Visible;
			this.bodeplot.Visibility = System.Windows.Visibility.Hidden;
			this.eqfilterbank.Visibility = System.Windows.Visibility.Hidden;
        }

		public void ShowMasterEQDialog( int c)
		{
			// Common pattern of the Show methods: hide the current view, make this one current,
			// select channel c and check its button, then show it. The bode plot's notifier is
			// pointed at this view so plot interaction reaches the master EQ. c must be a valid
			// index into inp. Bode plot and filter bank visibility is left unchanged.
			if(dialog!=null)
				dialog.Visibility = System.Windows.Visibility.Hidden;
            dialog = this.mastereqwindow;
			globaldevicedata.mainwindow.mastereqwindow.Channel = c;
			globaldevicedata.mainwindow.mastereqwindow.inp[c].IsChecked = true;
			this.mastereqwindow.Visibility = System.Windows.Visibility.Visible;
			this.bodeplot.BodeplotNotify = new DSPControllerUI.Bodeplot.BodeplotNotifier(mastereqwindow.BodeplotNotify);
		}

		private void show_inputrouting(object sender, System.Windows.RoutedEventArgs e)
		{
            System.Windows.Controls.Control btn = sender as System.Windows.Controls.Control;
			dspdialog = btn.Name;
			ShowInputRoutingDialog();
		}

		public void ShowInputRoutingDialog()
		{
			if(dialog!=null)
				dialog.Visibility = System.Windows.Visibility.Hidden;
            dialog = this.inputroutingwindow;
			this.inputroutingwindow.Visibility = System.Windows.Visibility.Visible;
		}


		private void show_mastereq(object sender, System.Windows.RoutedEventArgs e)
		{
			System.Windows.Controls.Control btn = sender as System.Windows.Controls.Control;
			dspdialog = btn.Name;
			// Reopens the master EQ on the channel it last showed, so switching sections does not
			// change the selected channel.
			ShowMasterEQDialog( globaldevicedata.mainwindow.mastereqwindow.Channel );
		}


		public void ShowSpeakerEQDialog( int c)
		{
			// Same pattern as ShowMasterEQDialog, but for the channel EQ view, checking outp[c]
			// and redirecting bode plot notifications to the channel EQ.
			if (dialog!=null)
				dialog.Visibility = System.Windows.Visibility.Hidden;
            dialog = this.channeleqwindow;
			globaldevicedata.mainwindow.channeleqwindow.Channel = c;
			globaldevicedata.mainwindow.channeleqwindow.outp[c].IsChecked = true;
			this.channeleqwindow.Visibility = System.Windows.Visibility.Visible;
			this.bodeplot.BodeplotNotify = new DSPControllerUI.Bodeplot.BodeplotNotifier(channeleqwindow.BodeplotNotify);
		}

		private void show_channeleq(object sender, System.Windows.RoutedEventArgs e)
		{
			System.Windows.Controls.Control btn = sender as System.Windows.Controls.Control;
			dspdialog = btn.Name;
			 // Reopens the channel EQ on its last channel.
			 ShowSpeakerEQDialog( globaldevicedata.mainwindow.channeleqwindow.Channel);
		}


		public void ShowArrayEQDialog( int c)
		{
			// Same pattern for the line array EQ view, which then receives the bode plot
			// notifications.
			if(dialog!=null)
				dialog.Visibility = System.Windows.Visibility.Hidden;
            dialog = this.linearrayeqwindow;
			globaldevicedata.mainwindow.linearrayeqwindow.Channel = c;
			globaldevicedata.mainwindow.linearrayeqwindow.outp[c].IsChecked = true;
			this.linearrayeqwindow.Visibility = System.Windows.Visibility.Visible;
			this.bodeplot.BodeplotNotify = new DSPControllerUI.Bodeplot.BodeplotNotifier(linearrayeqwindow.BodeplotNotify);
		}

		private void show_arrayeq(object sender, System.Windows.RoutedEventArgs e)
		{
			System.Windows.Controls.Control btn = sender as System.Windows.Controls.Control;
			dspdialog = btn.Name;
			ShowArrayEQDialog(globaldevicedata.mainwindow.linearrayeqwindow.Channel);
		}


		public void ShowArrayDelayDialog( int c)
		{
			// Delay views have no curve, so the shared bode plot and filter bank are hidden and
			// the notifier is left as it was.
			if(dialog!=null)
				dialog.Visibility = System.Windows.Visibility.Hidden;
            dialog = this.linearraydelaywindow;
			globaldevicedata.mainwindow.linearraydelaywindow.Channel = c;
			globaldevicedata.mainwindow.linearraydelaywindow.outp[c].IsChecked = true;
			this.linearraydelaywindow.Visibility = System.Windows.Visibility.Visible;
			this.bodeplot.Visibility = System.Windows.Visibility.Hidden;
			this.eqfilterbank.Visibility = System.Windows.Visibility.Hidden;
		}

		private void show_arraydelay(object sender, System.Windows.RoutedEventArgs e)
		{
			System.Windows.Controls.Control btn = sender as System.Windows.Controls.Control;
			dspdialog = btn.Name;
			ShowArrayDelayDialog( globaldevicedata.mainwindow.linearraydelaywindow.Channel);
		}


		public void ShowMasterDelayDialog( int c)
		{
			// Same as ShowArrayDelayDialog, applied to the master delay view.
			if(dialog!=null)
				dialog.Visibility = System.Windows.Visibility.Hidden;
            dialog = this.masterdelaywindow;
			globaldevicedata.mainwindow.masterdelaywindow.Channel = c;
			globaldevicedata.mainwindow.masterdelaywindow.outp[c].IsChecked = true;
			this.masterdelaywindow.Visibility = System.Windows.Visibility.Visible;
			this.bodeplot.Visibility = System.Windows.Visibility.Hidden;
			this.eqfilterbank.Visibility = System.Windows.Visibility.Hidden;
		}

		private void show_masterdelay(object sender, System.Windows.RoutedEventArgs e)
		{
			System.Windows.Controls.Control btn = sender as System.Windows.Controls.Control;
			dspdialog = btn.Name;
			ShowMasterDelayDialog( globaldevicedata.mainwindow.masterdelaywindow.Channel);
		}


		public void ShowSpeakerDelayDialog( int c)
		{
			// Same as ShowArrayDelayDialog, applied to the output delay view.
			if(dialog!=null)
				dialog.Visibility = System.Windows.Visibility.Hidden;
            dialog = this.outputdelaywindow;
			globaldevicedata.mainwindow.outputdelaywindow.Channel = c;
			globaldevicedata.mainwindow.outputdelaywindow.outp[c].IsChecked = true;
			this.outputdelaywindow.Visibility = System.Windows.Visibility.Visible;
			this.bodeplot.Visibility = System.Windows.Visibility.Hidden;
			this.eqfilterbank.Visibility = System.Windows.Visibility.Hidden;
		}


        private void show_outputdelay(object sender, System.Windows.RoutedEventArgs e)
		{
			System.Windows.Controls.Control btn = sender as System.Windows.Controls.Control;
			dspdialog = btn.Name;
			ShowSpeakerDelayDialog(globaldevicedata.mainwindow.outputdelaywindow.Channel) ;
		}


		public void ShowXOverDialog( int c)
		{
			// The crossover view hides only the filter bank and routes bode plot notifications to
			// itself. Its output button is checked last, after the view is visible.
			if(dialog!=null)
				dialog.Visibility = System.Windows.Visibility.Hidden;
			this.globaldevicedata.mainwindow.xoverwindow.Channel = c;
            dialog = this.xoverwindow;
			this.xoverwindow.Visibility = System.Windows.Visibility.Visible;
			this.eqfilterbank.Visibility = System.Windows.Visibility.Hidden;
			this.bodeplot.BodeplotNotify = new DSPControllerUI.Bodeplot.BodeplotNotifier(xoverwindow.BodeplotNotify);
			globaldevicedata.mainwindow.xoverwindow.outp[c].IsChecked = true;
		}

		private void show_xover(object sender, System.Windows.RoutedEventArgs e)
		{
			System.Windows.Controls.Control btn = sender as System.Windows.Controls.Control;
			dspdialog = btn.Name;
			ShowXOverDialog(globaldevicedata.mainwindow.xoverwindow.Channel);
		}


		public void ShowDynamicsDialog( int c)
		{
			// The dynamics view hides both shared plots and leaves the notifier unchanged.
			if(dialog!=null)
				dialog.Visibility = System.Windows.Visibility.Hidden;
			this.globaldevicedata.mainwindow.dynamicswindow.Channel = c;
            dialog = this.dynamicswindow;
			this.dynamicswindow.Visibility = System.Windows.Visibility.Visible;
			this.eqfilterbank.Visibility = System.Windows.Visibility.Hidden;
			this.bodeplot.Visibility = System.Windows.Visibility.Hidden;
			globaldevicedata.mainwindow.dynamicswindow.outp[c].IsChecked = true;
		}

		private void show_dynamics(object sender, System.Windows.RoutedEventArgs e)
		{
			System.Windows.Controls.Control btn = sender as System.Windows.Controls.Control;
			dspdialog = btn.Name;
			ShowDynamicsDialog(globaldevicedata.mainwindow.dynamicswindow.Channel);
		}


		public void ShowFIRDialog( int c)
		{
			// The FIR view hides the filter bank and takes over the bode plot notifications. Here
			// Channel is assigned after the output button is checked.
			if(dialog!=null)
				dialog.Visibility = System.Windows.Visibility.Hidden;
            dialog = this.firwindow;
			this.firwindow.Visibility = System.Windows.Visibility.Visible;
			this.eqfilterbank.Visibility = System.Windows.Visibility.Hidden;
			this.bodeplot.BodeplotNotify = new DSPControllerUI.Bodeplot.BodeplotNotifier(firwindow.BodeplotNotify);
			globaldevicedata.mainwindow.firwindow.outp[c].IsChecked = true;
			globaldevicedata.mainwindow.firwindow.Channel = c;
		}

		private void show_fir(object sender, System.Windows.RoutedEventArgs e)
		{
			System.Windows.Controls.Control btn = sender as System.Windows.Controls.Control;
			dspdialog = btn.Name;
			ShowFIRDialog(globaldevicedata.mainwindow.firwindow.Channel);
		}


        #region Window scaling

        public void SetupScaling()
        {
            // Transforms are built only on the first call; later calls change nothing. The DPI
            // comes from the main window's device transform, so an M11 of 1.5 gives 96 * 1.5 =
            // 144. Without an Application, the DPI is read from the screen device context.
            if (null == st)
            {
                int dpiX = 96;
                int dpiY = 96;

                // On this branch dpiX and dpiY come from the window's device transform.
                if (null != System.Windows.Application.Current)
                {
                    System.Windows.Window window = System.Windows.Application.Current.MainWindow;
                    System.Windows.PresentationSource presentationSource = System.Windows.PresentationSource.FromVisual(window);
                    CompositionTarget compositionTarget = presentationSource.CompositionTarget;
                    Matrix m = compositionTarget.TransformToDevice;
                    dpiX = (int)(96 * m.M11);
                    dpiY = (int)(96 * m.M22);
                }
                else
                {
                    // A zero window handle makes GetDC return the screen's device context, which
                    // is released again after both values are read.
                    HandleRef hwnd = new HandleRef(null, IntPtr.Zero);
                    HandleRef hDC = new HandleRef(null, GetDC(hwnd));

                    dpiX = GetDeviceCaps(hDC, 88);
                    dpiY = GetDeviceCaps(hDC, 90);

                    ReleaseDC(hwnd, hDC);
                }

                tt = new TranslateTransform(0, 0);
                st = new ScaleTransform(1, 1);

                mtg = new TransformGroup();
                mtg.Children.Add(st);

                btg = new TransformGroup();
                btg.Children.Add(st);
                btg.Children.Add(tt);

                // Save main window width and height origins.
                rcOrg.Right = (int)maingrid.Width * dpiX / 96;
                rcOrg.Bottom = (int)maingrid.Height * dpiY / 96;

                // Add the transformations.
                tabcontrol.RenderTransform = mtg;
                bodeplot.RenderTransform = btg;
            }
        }

        private void MainWindow_SizeChanged(object sender, System.Windows.SizeChangedEventArgs e)
        {
            MRECT rect;

            // Since main window dimensions can't be obtained from window_load
            // event, get it here.
            GetClientRect(new WindowInteropHelper(this).Handle, out rect);

            try
            {
                // Each axis scales independently, so the aspect ratio can change: a reference
                // width of 1263 and a client width of 1684 give scaleX ≈ 1.333. The division is
                // floating point, so a zero reference gives infinity instead of throwing. Before
                // SetupScaling has run, st is null and nothing is applied.
                double scaleX = (double)rect.Right / rcOrg.Right;
                double scaleY = (double)rect.Bottom / rcOrg.Bottom;

                if (null != st)
                {
                    st.ScaleX = scaleX;
                    st.ScaleY = scaleY;
                    // correct for right margins should be enough
                    tt.X = (scaleX) * bodeplot.Margin.Left - bodeplot.Margin.Left;
                    tt.Y = (scaleY) * bodeplot.Margin.Top - bodeplot.Margin.Top;
                }
            }
            catch (Exception)
            {
                // Supress exceptions
            }
        }

        #endregion
		
        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            switch (msg)
            {
				// If a device handle is still open, the omneo view's timer is stopped and the
				// native side is unloaded. handled stays false, so default processing of the
				// message continues.
				case  2:
					if(globaldevicedata.hdev != 0)
					{
						omneowindow.stoptimer();
						fnUnLoad((IntPtr)globaldevicedata.hdev);
						globaldevicedata.hdev = 0;	// set dev to zero so message in fnUnLoad above does not loop back here
					}
					handled = false;
					break;
				case  32872:	// 0x8068  // message sent from WDM, required by RPC
					handled = true;
					// Returns the device handle as the message result.
					return (IntPtr)globaldevicedata.hdev;
            }

            return IntPtr.Zero;
        }

        private void Window_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {

        }
    }
}
