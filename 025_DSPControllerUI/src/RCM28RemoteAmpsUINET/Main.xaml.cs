/*
 * A WPF window that hosts a set of DSP control panels for one device and swaps which of them is
 * visible. The constructor gives every panel the shared DEVICE object and, where needed, the
 * shared bode plot and EQ filter bank. LoadSettings reads the last selected panel, tab and window
 * position from a per-object file; Window_Loaded then reopens that panel and tab, and
 * Window_Unloaded writes them back. LoadSettings must run before Window_Loaded and after
 * globaldevicedata.objectname is set, because the file path is built from that name. SetupScaling
 * and MainWindow_SizeChanged stretch the tab control and bode plot with the client area, and the
 * native fnUnLoad releases the device handle when the window goes away.
 */
using System;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Windows.Media;
using System.Runtime.InteropServices;
using DSPControllerUI;
using System.IO;
using System.Diagnostics;
using DSLine;

namespace RCM28RemoteAmpsUINET
{
    /// <summary>
    /// Interaction logic for Main.xaml
    /// </summary>
    [ComVisible(true)]

    public partial class Main : Window
    {
        /// <summary>
        /// Panel currently shown; each Show method hides it before replacing it, so only one panel
        /// is visible at a time. It is null until the first panel is shown.
        /// </summary>
        public UIElement   dialog;
        /// <summary>
        /// Design size of maingrid in device pixels, set by SetupScaling; only Right and Bottom are
        /// filled, and MainWindow_SizeChanged divides the client size by them.
        /// </summary>
        private MRECT    rcOrg;
        /// <summary>
        /// Host window rectangle read from the hostrect setting: Left and Top come from the file,
        /// and the size comes from the defaults as CalcRect leaves them.
        /// </summary>
        public MRECT    rcHostrect;
        /// <summary>
        /// Fills the client area of hWnd in device pixels; the origin is 0,0, so Right and Bottom
        /// are the width and height.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern bool GetClientRect(IntPtr hWnd, out MRECT lpRect);

	    //Variables for DSP control.
        private IntPtr           hwndParent;  // Parent window's HWND

        /// <summary>
        /// Name of the radio button of the last panel shown; Window_Loaded looks it up with
        /// FindName, and Window_Unloaded saves it.
        /// </summary>
        public string		 dspdialog;
        /// <summary>
        /// Selected tab index kept as text; Convert.ToInt32 turns a null value into 0, so the first
        /// tab is used when the setting is missing.
        /// </summary>
        public string		 devicedialog;
        public DEVICE            globaldevicedata;
        public IntPtr UnmanagedRCM28RemoteAmpsUI;

        /// <summary>
        /// Created once by SetupScaling; while st is null, MainWindow_SizeChanged changes nothing.
        /// </summary>
        ScaleTransform st;
        RotateTransform rt;
        TranslateTransform tt;
        /// <summary>
        /// mtg only scales the tab control; btg scales the bode plot with the same st and then
        /// moves it by tt, so one change to st updates both.
        /// </summary>
        TransformGroup mtg;
        TransformGroup btg;
        StringBuilder sb = new StringBuilder();

        public Main()
        {
            // The named panels used below exist only after InitializeComponent.
            InitializeComponent();

            globaldevicedata = new DEVICE();

            //Setup references for all the device panels
            globaldevicedata.mainwindow		            = this;
            // Every panel shares one DEVICE and one bode plot, so a change made in one panel is
            // seen by the others.
            bodeplot.globaldevicedata		            = globaldevicedata;
            signalflowwindow.globaldevicedata           = globaldevicedata;
            channeleqwindow.globaldevicedata            = globaldevicedata;
            channeleqwindow.bodeplot                    = bodeplot;
            channeleqwindow.eqfilterbank                = eqfilterbank;
            mastereqwindow.globaldevicedata             = globaldevicedata;
            mastereqwindow.bodeplot                     = bodeplot;
            mastereqwindow.eqfilterbank                 = eqfilterbank;
            masterdelaywindow.globaldevicedata          = globaldevicedata;
            masterdelaywindow.bodeplot                  = bodeplot;
            linearrayeqwindow.globaldevicedata          = globaldevicedata;
            linearrayeqwindow.bodeplot                  = bodeplot;
            linearrayeqwindow.eqfilterbank              = eqfilterbank;
            linearraydelaywindow.globaldevicedata       = globaldevicedata;
            linearraydelaywindow.bodeplot               = bodeplot;
            outputdelaywindow.globaldevicedata          = globaldevicedata;
            outputdelaywindow.bodeplot                  = bodeplot;
            xoverwindow.globaldevicedata                = globaldevicedata;
            xoverwindow.bodeplot                        = bodeplot;
            firwindow.globaldevicedata                  = globaldevicedata;
            firwindow.bodeplot                          = bodeplot;
            dynamicswindow.globaldevicedata             = globaldevicedata;
            speakerwindow.globaldevicedata              = globaldevicedata;
            speakerwindow.bodeplot                      = bodeplot;
            configurationwindow.globaldevicedata        = globaldevicedata;
            loadwindow.globaldevicedata                 = globaldevicedata;
            loadwindow.bodeplot                         = bodeplot;
            supervisionwindow.globaldevicedata          = globaldevicedata;
            omneowindow.globaldevicedata                = globaldevicedata;

            // Opens the output panel as the starting page; Window_Loaded may replace it with the
            // saved panel.
            RadioButton rb = (RadioButton)this.FindName("outputbtn");

            if (rb != null)
            {
                rb.IsChecked = true;
                // Raising Click runs the button's click handler, which records the name and shows
                // its panel as a real click would.
                rb.RaiseEvent(new RoutedEventArgs(Button.ClickEvent));
            }
        }

        public void LoadSettings()
        {
            string		path;
	        StreamReader	rd;

	        path = Path.GetDirectoryName(System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName);
	        // The settings file is named after objectname, with the .ds extension, under a Temp
	        // folder next to the executable; Window_Unloaded writes to the same path.
	        path = path + @"\\Temp\\" + globaldevicedata.objectname + ".ds";

            try
            {
                rd = new StreamReader(path);
                while (!rd.EndOfStream)
                {
                    // Each line is split by CLine into a keyword and a value, as written by
                    // Window_Unloaded, for example "dspdialog=outputbtn".
                    CLine linebuf = new CLine(rd.ReadLine());
                    if (linebuf.GetKeyword() == "maindialog")
                        devicedialog = linebuf.GetValue();
                    else if (linebuf.GetKeyword() == "dspdialog")
                        dspdialog = linebuf.GetValue();
                    else if (linebuf.GetKeyword() == "hostrect")
                    {
                        // A value such as "100,50,842x718" splits into four parts, but only x and
                        // y are read; w and h keep 842 and 718.
                        string[] values = linebuf.GetValue().Split(',', 'x');
                        int x = 20, y = 20, w = 842, h = 718;
                        try
                        {
                            x = Convert.ToInt32(values[0]);
                            y = Convert.ToInt32(values[1]);
                        }
                        catch (SystemException)
                        {
                            x = 20;
                            y = 20;
                            w = 842;
                            h = 718;
                        }
                        // The values are passed by reference so that CalcRect can change them
                        // before the rectangle is built.
                        QuasaRel.CheckWindowPosition.CalcRect(ref x, ref y, ref w, ref h);
                        rcHostrect.Left = x;
                        rcHostrect.Top = y;
                        // For x = 100 and y = 50, the rectangle becomes 100,50 to 942,768.
                        rcHostrect.Right = rcHostrect.Left + w;
                        rcHostrect.Bottom = rcHostrect.Top + h;
                    }
                    else if (linebuf.GetKeyword() == "showref")
                    {
                        string[] values = linebuf.GetValue().Split(',');
                        // Both flags are needed; a value that is not "True" or "False" (case
                        // ignored) throws and ends the whole read through the outer catch.
                        if (values.Count() > 1)
                        {
                            globaldevicedata.ui.showref[0] = System.Convert.ToBoolean(values[0]);
                            globaldevicedata.ui.showref[1] = System.Convert.ToBoolean(values[1]);
                        }
                    }
                    else if (linebuf.GetKeyword() == "showmeas")
                    {
                        string[] values = linebuf.GetValue().Split(',');
                        if (values.Count() > 1)
                        {
                            globaldevicedata.ui.showmeas[0] = System.Convert.ToBoolean(values[0]);
                            globaldevicedata.ui.showmeas[1] = System.Convert.ToBoolean(values[1]);
                        }
                    }
                    else if (linebuf.GetKeyword() == "range")
                    {
                        string[] values = linebuf.GetValue().Split(',');
                        if (values.Count() > 0)
                        {
                            // Only the first comma-separated part is read as an unsigned number.
                            globaldevicedata.ui.range = Convert.ToUInt32(values[0]);
                        }
                    }
                }
                rd.Close();
            }
            catch (Exception)
            {

            }
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Reopens the saved panel by raising its button's Click, which sets dialog through the
            // matching show handler.
            RadioButton rb = (RadioButton)this.FindName(dspdialog);
            if (rb != null)
            {
                rb.IsChecked = true;
                rb.RaiseEvent(new RoutedEventArgs(Button.ClickEvent));
            }
            tabcontrol.SelectedIndex = Convert.ToInt32(devicedialog);
            HwndSource source = HwndSource.FromHwnd(new WindowInteropHelper(this).Handle);
            // The window handle exists once the window is loaded, so the WndProc hook is added
            // here.
            source.AddHook(WndProc);
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            // Unlike WndProc, this calls fnUnLoad without checking hdev, so it runs even after
            // WndProc has set hdev to 0.
            fnUnLoad((IntPtr)globaldevicedata.hdev);
        }

        private void Window_Unloaded(object sender, RoutedEventArgs e)
        {
            string		path;
            StreamWriter	sw;

            path = Path.GetDirectoryName(System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName);
            path = path + @"\\Temp\\" + globaldevicedata.objectname + ".ds";

            try
            {
                sw = new StreamWriter(path);
                // Only the tab, the panel and the position are written; showref, showmeas and
                // range are read by LoadSettings but are not saved here.
                sw.WriteLine("maindialog=" + tabcontrol.SelectedIndex.ToString());
                sw.WriteLine("dspdialog=" + dspdialog);
                // Left and Top are doubles; they are written as integers so that Convert.ToInt32
                // reads them back on reload.
                sw.WriteLine("hostrect=" + ((int)Left).ToString() + "," + ((int)Top).ToString() + "," + ((int)ActualWidth).ToString() + "x" + ((int)ActualHeight).ToString());
                sw.Close();
            }
            catch
            {

            }
            GC.Collect();
            GC.WaitForFullGCComplete();
        }

        /// <summary>
        /// Channels 0 to 5 get their own colors; any other index, including a negative one, is
        /// white.
        /// </summary>
        static public System.Windows.Media.Color GetChannelColor(int c)
        {
            switch (c)
            {
                case 0: return Color.FromRgb(3, 254, 3);
                case 1: return Color.FromRgb(254, 159, 3);
                case 2: return Color.FromRgb(254, 3, 3);
                case 3: return Color.FromRgb(254, 254, 3);
                case 4: return Color.FromRgb(3, 254, 254);
                case 5: return Color.FromRgb(254, 3, 254);
                default: return Color.FromRgb(255, 255, 255);
            }
        }

        private void show_signalflow(object sender, RoutedEventArgs e)
        {
            Control b = sender as Control;
            // The sender's name is saved so that the same panel reopens next time; each show
            // handler does this.
            dspdialog = b.Name;

            if (dialog != null)
                dialog.Visibility = System.Windows.Visibility.Hidden;
            dialog = signalflowwindow;
            signalflowwindow.Visibility = System.Windows.Visibility.Visible;

            // The signal flow panel uses neither the bode plot nor the EQ filter bank, so both are
            // hidden.
            bodeplot.Visibility = eqfilterbank.Visibility = System.Windows.Visibility.Hidden;
        }

        public void ShowMasterEQDialog(int channel)
        {
            if (dialog != null)
                dialog.Visibility = System.Windows.Visibility.Hidden;
            dialog = mastereqwindow;
            mastereqwindow.Channel = channel;
            mastereqwindow.Visibility = System.Windows.Visibility.Visible;
            // Bode plot callbacks now go to the visible EQ panel. The bode plot and filter bank
            // visibility is not changed here.
            bodeplot.BodeplotNotify = new Bodeplot.BodeplotNotifier(mastereqwindow.BodeplotNotify);
        }

        private void show_mastereq(object sender, RoutedEventArgs e)
        {
            Control b = sender as Control;
            dspdialog = b.Name;
            // Passes the panel's own Channel back in, so reopening keeps the channel it last
            // showed.
            ShowMasterEQDialog(mastereqwindow.Channel);
        }

        public void ShowSpeakerEQDialog(int channel)
        {
            if (dialog != null)
                dialog.Visibility = System.Windows.Visibility.Hidden;
            dialog = channeleqwindow;
            // globaldevicedata.mainwindow is this window (set in the constructor), so this sets
            // the same panel's Channel.
            globaldevicedata.mainwindow.channeleqwindow.Channel = channel;
            channeleqwindow.Visibility = System.Windows.Visibility.Visible;
            bodeplot.BodeplotNotify = new Bodeplot.BodeplotNotifier(channeleqwindow.BodeplotNotify);
        }

        private void show_channeleq(object sender, RoutedEventArgs e)
        {
            Control b = sender as Control;
            dspdialog = b.Name;
            ShowSpeakerEQDialog(globaldevicedata.mainwindow.channeleqwindow.Channel);
        }

        public void ShowArrayEQDialog(int channel)
        {
            if (dialog != null)
                dialog.Visibility = System.Windows.Visibility.Hidden;
            dialog = linearrayeqwindow;
            linearrayeqwindow.Visibility = System.Windows.Visibility.Visible;
            globaldevicedata.mainwindow.linearrayeqwindow.Channel = channel;
            bodeplot.BodeplotNotify = new Bodeplot.BodeplotNotifier(linearrayeqwindow.BodeplotNotify);
        }

        private void show_arrayeq(object sender, RoutedEventArgs e)
        {
            Control b = sender as Control;
            dspdialog = b.Name;
            ShowArrayEQDialog(globaldevicedata.mainwindow.linearrayeqwindow.Channel);
        }

        public void ShowArrayDelayDialog()
        {
            if (dialog != null)
                dialog.Visibility = System.Windows.Visibility.Hidden;
            dialog = linearraydelaywindow;
            linearraydelaywindow.Visibility = System.Windows.Visibility.Visible;
            // The delay panels hide both plots and keep BodeplotNotify as it is, so it still
            // points to the last panel that set it.
            bodeplot.Visibility = eqfilterbank.Visibility = System.Windows.Visibility.Hidden;
        }

        private void show_arraydelay(object sender, RoutedEventArgs e)
        {
            Control b = sender as Control;
            dspdialog = b.Name;
            ShowArrayDelayDialog();
        }

        public void ShowMasterDelayDialog()
        {
            if (dialog != null)
                dialog.Visibility = System.Windows.Visibility.Hidden;
            dialog = masterdelaywindow;
            masterdelaywindow.Visibility = System.Windows.Visibility.Visible;
            bodeplot.Visibility = eqfilterbank.Visibility = System.Windows.Visibility.Hidden;
        }

        private void show_masterdelay(object sender, RoutedEventArgs e)
        {
            Control b = sender as Control;
            dspdialog = b.Name;
            ShowMasterDelayDialog();
        }

        public void ShowSpeakerDelayDialog()
        {
            if (dialog != null)
                dialog.Visibility = System.Windows.Visibility.Hidden;
            dialog = outputdelaywindow;
            outputdelaywindow.Visibility = System.Windows.Visibility.Visible;
            bodeplot.Visibility = eqfilterbank.Visibility = System.Windows.Visibility.Hidden;
        }

        private void show_outputdelay(object sender, RoutedEventArgs e)
        {
            Control b = sender as Control;
            dspdialog = b.Name;
            ShowSpeakerDelayDialog();
        }

        public void ShowXOverDialog(int channel)
        {
            if (dialog != null)
                dialog.Visibility = System.Windows.Visibility.Hidden;
            dialog = xoverwindow;
            xoverwindow.Visibility = System.Windows.Visibility.Visible;
            eqfilterbank.Visibility = System.Windows.Visibility.Hidden;
            // The crossover panel keeps the bode plot but hides the filter bank. Channel is set
            // after the panel is shown, unlike the master EQ panel.
            bodeplot.BodeplotNotify = new Bodeplot.BodeplotNotifier(xoverwindow.BodeplotNotify);
            globaldevicedata.mainwindow.xoverwindow.Channel = channel;
        }

        private void show_xover(object sender, RoutedEventArgs e)
        {
            Control b = sender as Control;
            dspdialog = b.Name;
            ShowXOverDialog(globaldevicedata.mainwindow.xoverwindow.Channel);
        }

        public void ShowDynamicsDialog(int channel)
        {
            if (dialog != null)
                dialog.Visibility = System.Windows.Visibility.Hidden; 
            dialog = dynamicswindow;
            dynamicswindow.Visibility = System.Windows.Visibility.Visible;
            eqfilterbank.Visibility = System.Windows.Visibility.Hidden;
            // Hides both plots and does not change BodeplotNotify.
            bodeplot.Visibility = eqfilterbank.Visibility = System.Windows.Visibility.Hidden;
            globaldevicedata.mainwindow.dynamicswindow.Channel = channel;
        }

        private void show_dynamics(object sender, RoutedEventArgs e)
        {
            Control b = sender as Control;
            dspdialog = b.Name;
            ShowDynamicsDialog(globaldevicedata.mainwindow.dynamicswindow.Channel);
        }

        public void ShowFIRDialog(int channel)
        {
            if (dialog != null)
                dialog.Visibility = System.Windows.Visibility.Hidden;
            dialog = firwindow;
            firwindow.Visibility = System.Windows.Visibility.Visible;
            eqfilterbank.Visibility = System.Windows.Visibility.Hidden;
            bodeplot.BodeplotNotify = new Bodeplot.BodeplotNotifier(firwindow.BodeplotNotify);
            globaldevicedata.mainwindow.firwindow.Channel = channel;
        }

        private void show_fir(object sender, RoutedEventArgs e)
        {
            Control b = sender as Control;
            dspdialog = b.Name;
            ShowFIRDialog(globaldevicedata.mainwindow.firwindow.Channel);
        }

        public void SetupScaling()
        {
            // Runs only once; later calls leave the existing transforms in place.
            if (st == null)
            {
                int screenwidth = 96;
                int screenheight = 96;
                if (System.Windows.Application.Current != null)
                {
                    System.Windows.Window win = System.Windows.Application.Current.MainWindow;
                    System.Windows.PresentationSource p = PresentationSource.FromVisual(win);
                    // On this branch the DPI values are taken from the device transform matrix m.
                    System.Windows.Media.Matrix m = p.CompositionTarget.TransformToDevice;
                    // The device transform gives the scale from device-independent units; for
                    // example, M11 = 1.25 gives 120 dpi.
                    screenwidth = (int)Math.Round(96 * m.M11);
                    screenheight = (int)Math.Round(96 * m.M22);
                }
                else
                {
                    // Without an Application, the DPI is read through GDI from the screen device
                    // context that GetDC returns for a null window.
                    System.Runtime.InteropServices.HandleRef hwnd = new System.Runtime.InteropServices.HandleRef(null, System.IntPtr.Zero);
                    System.Runtime.InteropServices.HandleRef hdc = new System.Runtime.InteropServices.HandleRef(null, GetDC(hwnd));
                    screenwidth = GetDeviceCaps(hdc, 88);   // LOGPIXELSX
                    screenheight = GetDeviceCaps(hdc, 90);  // LOGPIXELSY
                    // The device context was obtained for the null window, so it is released with
                    // the same null window handle.
                    ReleaseDC(hwnd, hdc);
                }
                tt = new System.Windows.Media.TranslateTransform(0.0, 0.0);
                st = new System.Windows.Media.ScaleTransform(1.0, 1.0);

                mtg = new System.Windows.Media.TransformGroup();
                mtg.Children.Add(st);

                btg = new System.Windows.Media.TransformGroup();
                btg.Children.Add(st);
                btg.Children.Add(tt);

                // The cast applies to Width before the integer multiply and divide; a width of 842
                // at 120 dpi gives 842 * 120 / 96 = 1052.
                rcOrg.Right = (int)this.maingrid.Width * screenwidth / 96;
                rcOrg.Bottom = (int)this.maingrid.Height * screenheight / 96;

                tabcontrol.RenderTransform = mtg;
                bodeplot.RenderTransform = btg;
            }
        }

        private void MainWindow_SizeChanged(object sender, System.Windows.SizeChangedEventArgs e)
        {
            MRECT p;
            GetClientRect(new WindowInteropHelper(this).Handle, out p);
            
            // Client width over design width; 1263 / 1052 gives about 1.2. Before SetupScaling,
            // rcOrg is zero and the division gives infinity or NaN, but st is null, so nothing is
            // applied.
            double scalex = (double)p.Right / (double)rcOrg.Right;
            double scaley = (double)p.Bottom / (double)rcOrg.Bottom;

            try
            {
                if (st != null)
                {
                    st.ScaleX = scalex;
                    st.ScaleY = scaley;
                    // The bode plot's own scale does not move its margin, so it is shifted by
                    // (scale − 1) × margin; a left margin of 100 at 1.2 moves it 20 to the right.
                    tt.X = scalex * bodeplot.Margin.Left - bodeplot.Margin.Left;
                    tt.Y = scaley * bodeplot.Margin.Top - bodeplot.Margin.Top;
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Four ints in the field order of the Win32 RECT, so GetClientRect can fill it directly.
        /// </summary>
        public struct MRECT
        {
            public int Left;
            public int Top;
            public int Right;
            public int Bottom;
        }

        #region Device iquery
        /// <summary>
        /// Native call that releases the device handle kept in globaldevicedata.hdev.
        /// </summary>
        [DllImport("RCM28RemoteAmpsUI")]
        public static extern void fnUnLoad(IntPtr hWnd);
        #endregion

        #region Screen scaling
        [DllImport("user32.dll")]
        static extern IntPtr GetDC(System.Runtime.InteropServices.HandleRef hwnd);
        [DllImport("Gdi32.dll")]
        static extern int GetDeviceCaps(System.Runtime.InteropServices.HandleRef hwnd, int index);
        [DllImport("user32.dll")]
        static extern bool ReleaseDC(HandleRef hwnd, HandleRef dc);
        #endregion

        /// <summary>
        /// Hook on the window's messages; only WM_DESTROY is acted on.
        /// </summary>
        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam,
                                       ref bool handled)
        {
            switch (msg)
            {

                case 2:    // WM_DESTROY
                    if (globaldevicedata.hdev != 0)
                    {
                        fnUnLoad((IntPtr)globaldevicedata.hdev);
                        // Clearing hdev means a second WM_DESTROY does not call fnUnLoad again.
                        globaldevicedata.hdev = 0;
                    }
                    // The message is not marked handled, so WPF still runs its own destroy
                    // processing; the return value is then ignored.
                    handled = false;
                    break;
            }

            return (IntPtr)0L;
        }
    }


}
