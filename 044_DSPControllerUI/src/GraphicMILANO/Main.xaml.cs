/*
 * Hosts the graphic-equalizer view and its Bode plot in one window, and both views read a single
 * shared device-data object created in the constructor. Settings persist as key=value lines in a
 * per-object .ds file in a Temp folder next to the running executable: LoadSettings reads it
 * before the window is shown, and Window_Unloaded writes it back. SetupScaling records the grid's
 * size in device pixels once, and each resize then scales the content to the current client area
 * relative to that size. Closing or destroying the window releases the native device handle
 * through fnUnLoad.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Media;
using System.Windows.Interop;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Runtime.InteropServices;
using System.Diagnostics;

namespace GraphicMILANO
{
    /// <summary>
    /// Interaction logic for Main.xaml
    /// </summary>
    [ComVisible(true)]
    public partial class Main : Window
    {
        [DllImport("user32.dll")]
        public static extern bool GetClientRect(IntPtr hWnd, out MRECT lpRect);
        [DllImportAttribute("GraphicEQ2UI", EntryPoint = "fnUnLoad")]
        public static extern void fnUnLoad(IntPtr hWnd);


        IntPtr hwndParent;
        public UIElement dialog;
        ScaleTransform st;
        RotateTransform rt;
        TranslateTransform tt;
        TransformGroup mtg;
        TransformGroup btg;
        /// <summary>
        /// Main grid size in device pixels, set by SetupScaling; it stays zero until then.
        /// </summary>
        MRECT rcOrg;
        /// <summary>
        /// Window placement read from the hostrect setting. It stays all zero when no such line was
        /// loaded, and SetWindowSize treats that as no saved placement.
        /// </summary>
        public MRECT rcHostrect;

        public string dspdialog;
        public string devicedialog ;

        public DSPControllerUI.DEVICE globaldevicedata;
        public IntPtr UnmanagedRCM28DSPUI;

        public Main()
        {
            InitializeComponent();

            // Every view is given this same instance, so a change made through one is seen by the
            // others.
            globaldevicedata = new DSPControllerUI.DEVICE();
            globaldevicedata.mainwindow = this;

            graphiceqwindow.globaldevicedata = globaldevicedata;
            graphiceqwindow.bodeplot = bodeplot;
            bodeplot.globaldevicedata = globaldevicedata;
            bodeplot.Format = DSPControllerUI.DATATYPE.GRAPHICEQ;
            bodeplot.ActiveChannel = 0;
            // The plot's delay-unit and temperature controls set crossover delays; with no
            // crossover view here they stay hidden.
            bodeplot.delayoptions.Visibility = Visibility.Collapsed;
            // Notifications from the plot are forwarded to the equalizer view.
            bodeplot.BodeplotNotify = new DSPControllerUI.Bodeplot.BodeplotNotifier(graphiceqwindow.BodeplotNotify);
        }
        [DllImportAttribute("User32.dll")]
        static extern IntPtr GetDC(HandleRef hwnd);
        [DllImportAttribute("Gdi32.dll")]
        static extern int GetDeviceCaps(HandleRef hwnd, int index);
        [DllImportAttribute("User32.dll")]
        static extern bool ReleaseDC(HandleRef hwnd, HandleRef dc);

        StringBuilder sb = new StringBuilder();

        /// <summary>
        /// Each line is parsed into a keyword and a value, and unknown keywords are skipped. Any
        /// exception, such as a missing file or a showref value other than True or False, ends the
        /// whole read silently and keeps whatever was set so far.
        /// </summary>
        public void LoadSettings()
        {
            string directory = Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName);
            directory += "\\\\Temp\\\\" + globaldevicedata.objectname + ".ds";


            try
            {
                StreamReader sr = new StreamReader(directory);
                while (sr.EndOfStream == false)
                {
                    DSLine.CLine linecontent;
                    linecontent = new DSLine.CLine(sr.ReadLine());

                    if (linecontent.GetKeyword() == "maindialog")
                    {
                        devicedialog = linecontent.GetValue();
                        continue;
                    }
                    if (linecontent.GetKeyword() == "dspdialog")
                    {
                        dspdialog = linecontent.GetValue();
                        continue;
                    }
                    if (linecontent.GetKeyword() == "hostrect")
                    {
                        // A value written as 20,20,842x718 splits on both separators into four
                        // parts, but only the first two, left and top, are read here; width and
                        // height stay at the defaults below. A left or top that cannot be parsed
                        // keeps its default.
                        string[] rectarray = linecontent.GetValue().Split(new char[] { ',', 'x' });
                        // trim outside area position
                        int outArealeft = 20;
                        int outAreatop = 20;
                        int outAreawidth = 842;
                        int outAreaheight = 718;
                        try
                        {
                            outArealeft = Convert.ToInt32(rectarray[0]);
                            outAreatop = Convert.ToInt32(rectarray[1]);
                        }
                        catch (System.SystemException)
                        {
                        }
                        // CalcRect may adjust all four values before they become the host
                        // rectangle, whose right and bottom are left plus width and top plus
                        // height.
                        QuasaRel.CheckWindowPosition.CalcRect(ref outArealeft, ref outAreatop, ref outAreawidth, ref outAreaheight);
                        rcHostrect.Left = outArealeft;
                        rcHostrect.Top = outAreatop;
                        rcHostrect.Right = rcHostrect.Left + outAreawidth;
                        rcHostrect.Bottom = rcHostrect.Top + outAreaheight;

                        continue;
                    }
                    if (linecontent.GetKeyword() == "showref")
                    {
                        string[] showrefarray = linecontent.GetValue().Split(new char[] { ',' });
                        // Needs at least two entries, one per slot; with fewer, both flags keep
                        // their values.
                        if (showrefarray.Count() > 1)
                        {
                            globaldevicedata.ui.showref[0] = Convert.ToBoolean(showrefarray[0]) ;
                            globaldevicedata.ui.showref[1] = Convert.ToBoolean(showrefarray[1] );
                        }
                        continue;
                    }
                    if (linecontent.GetKeyword() == "showmeas")
                    {
                        string[] showmeasarray = linecontent.GetValue().Split(new char[] { ',' });
                        if (showmeasarray.Count() > 1)
                        {
                            globaldevicedata.ui.showmeas[0] = Convert.ToBoolean(showmeasarray[0]);
                            globaldevicedata.ui.showmeas[1] = Convert.ToBoolean(showmeasarray[1]);
                        }
                        continue;
                    }
                    if (linecontent.GetKeyword() == "range")
                    {
                        string[] rangearray = linecontent.GetValue().Split(new char[] { ',' });
                        if (rangearray.Count() > 0)
                        {
                            // Only the first entry is used, read as a signed integer and cast to
                            // unsigned.
                            globaldevicedata.ui.range = (uint)Convert.ToInt32(rangearray[0]);
                        }
                        continue;
                    }
                }
                sr.Close();
            }

            catch (Exception)
            {

            }
        }
        //* Window Event Handling *************************************************************
        public struct MRECT { public int Left; public int Top; public int Right; public int Bottom; }
        /// <summary>
        /// Selects the radio button whose name was saved as dspdialog and raises its Click event,
        /// so its handler runs as if it had been clicked. The message hook is added here, once the
        /// native window exists.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            RadioButton obj = (RadioButton)FindName(dspdialog);
            if (obj != null)
            {
                obj.IsChecked = true;
                obj.RaiseEvent(new RoutedEventArgs(RadioButton.ClickEvent));
            }
            HwndSource m_parentwin = HwndSource.FromHwnd(new WindowInteropHelper(this).Handle);
            m_parentwin.AddHook(new HwndSourceHook(this.WndProc));
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            fnUnLoad((IntPtr)globaldevicedata.hdev);
        }
        /// <summary>
        /// Writes the settings in the form LoadSettings reads, taking the size from the rendered
        /// window so the next load restores the last placement; maindialog is not written. Write
        /// failures are ignored.
        /// </summary>
        private void Window_Unloaded(object sender, RoutedEventArgs e)
        {
            string directory = Path.GetDirectoryName(System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName);
            directory = directory + "\\\\Temp\\\\" + globaldevicedata.objectname + ".ds";

            try
            {
                StreamWriter sw = new StreamWriter(directory);
                sw.WriteLine("dspdialog=" + dspdialog);
                // left,top,width x height = left,top,dialogwidth x dialogheight
                sw.WriteLine("hostrect=" + ((int)Left).ToString() + "," + ((int)Top).ToString() + "," + ((int)ActualWidth).ToString() + "x" + ((int)ActualHeight).ToString());
                sw.WriteLine("showref=" + globaldevicedata.ui.showref[0].ToString() + "," + globaldevicedata.ui.showref[1].ToString());
                sw.WriteLine("showmeas=" + globaldevicedata.ui.showmeas[0].ToString() + "," + globaldevicedata.ui.showmeas[1].ToString());
                sw.WriteLine("range=" + globaldevicedata.ui.range);

                sw.Close();
            }

            catch { 
            } 
        }
        /// <summary>
        /// Channels 0 to 5 get distinct colors; any other index gets white.
        /// </summary>
        public static Color GetChannelColor(int c)
        {
            switch (c)
            {
                case 0: // green
                    return Color.FromRgb(0x03, 0xFE , 0x03);
                case 1: // amber
                    return Color.FromRgb(0xFE, 0x9F , 0x03);
                case 2: // red
                    return Color.FromRgb(0xFE, 0x03, 0x03);
                case 3: // yellow
                    return Color.FromRgb(0xFE, 0xFE, 0x03);
                case 4: // cyan
                    return Color.FromRgb(0x03, 0xFE, 0xFE);
                case 5: // magenta
                    return Color.FromRgb(0xFE, 0x03, 0xFE);
                default:
                    return Color.FromRgb(0xFF, 0xFF, 0xFF);
            }
        }
        /// <summary>
        /// Runs once, because later calls see st set and skip the body. DPI comes from the
        /// application's main window when a WPF application exists, and otherwise from the screen
        /// device context. The grid size is converted to device pixels: a width of 800 at 144 dpi
        /// gives 800 * 144 / 96 = 1200, which matches the pixel units GetClientRect reports.
        /// </summary>
        public void SetupScaling()
        {
            if (st == null)
            {
                int dpiX = 96;
                int dpiY = 96;

                if (System.Windows.Application.Current != null)
                {
                    Window window = System.Windows.Application.Current.MainWindow;
                    PresentationSource presentationSource = System.Windows.PresentationSource.FromVisual(window);
                    Matrix toDevice = presentationSource.CompositionTarget.TransformToDevice;
                    dpiX = (int)Math.Round(96 * toDevice.M11);
                    dpiY = (int)Math.Round(96 * toDevice.M22);
                }
                else
                {
                    HandleRef hWnd = new HandleRef(null, IntPtr.Zero);
                    HandleRef hWndDC = new HandleRef(null, GetDC(hWnd));
                    dpiX = GetDeviceCaps(hWndDC, 88/*LOGPIXELSX*/);
                    dpiY = GetDeviceCaps(hWndDC, 90/*LOGPIXELSY*/);
                    ReleaseDC(hWnd, hWndDC);
                }

                tt = new TranslateTransform(0.0, 0.0);
                st = new ScaleTransform(1.0, 1.0);
                mtg = new TransformGroup();
                btg = new TransformGroup();

                btg.Children.Add(st);
                btg.Children.Add(tt);

                rcOrg.Right = (int)maingrid.Width * dpiX / 96;
                rcOrg.Bottom = (int)maingrid.Height * dpiY / 96;

                // Only the scale-and-translate group is applied; MainWindow_SizeChanged later
                // changes its scale.
                maingrid1.RenderTransform = btg;
            }
        }

        /// <summary>
        /// The scale is client size over the recorded grid size: a client 600 pixels wide over 1200
        /// gives 0.5. Before SetupScaling, rcOrg is zero and st is null, so the result is not
        /// applied.
        /// </summary>
        private void MainWindow_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            MRECT rcCur;
            double scaleX, scaleY;

            GetClientRect(new WindowInteropHelper(this).Handle, out rcCur);

            scaleX = (double)rcCur.Right / (double)rcOrg.Right;
            scaleY = (double)rcCur.Bottom / (double)rcOrg.Bottom;
            if (st != null)
            {
                st.ScaleX = scaleX;
                st.ScaleY = scaleY;
            }
        }

        /// <summary>
        /// For message 2, the device handle is unloaded and then zeroed so this handler does not
        /// unload it twice. handled stays false so WPF still processes the message.
        /// </summary>
        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            switch (msg)
            {
                case 2:
                    {
                        // main window destroyed, so unload the script
                        if (globaldevicedata.hdev != 0)
                        {
                            fnUnLoad((IntPtr)globaldevicedata.hdev);
                            globaldevicedata.hdev = 0;
                        }
                        handled = false;
                    }
                    break;
            }

            return IntPtr.Zero;
        }
    }
}
