/*
 * Hosts the DSP editing panels for one device in a WPF window and keeps them in step with the
 * hardware. The constructor hands every panel the same device data object and, where needed, the
 * shared Bode plot and EQ filter bank. LoadSettings reads the saved dialog, tab and window
 * rectangle, Main_Loaded restores that view and looks up the device IDs it needs, and OnTimer then
 * polls the device, refreshes the cached parameters and recomputes the filter curves. The show_*
 * handlers swap which panel is visible, Main_Closed writes the settings back in the format
 * LoadSettings reads, and SetupScaling with MainWindow_SizeChanged scales the layout to the client
 * area. A group of static helpers reads the system ARP table through the Windows IP Helper API.
 */
using System;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

using System.ComponentModel;   //Win32Exception
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.NetworkInformation;
using System.Reflection;
using System.Runtime.InteropServices;
using QuasaRel;


namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for MainDSP.xaml
    /// </summary>
    public partial class MainDSP : Window
    {
        /// <summary>
        /// Reused text buffer for the speaker string that OnTimer reads; its length is reset before
        /// each read so the device call gets a fixed 256-character buffer.
        /// </summary>
        private StringBuilder sb = new StringBuilder();
        /// <summary>
        /// Source string of the merged theme dictionary that ThemeButton_Click looks for; it starts
        /// at defaulttheme and then holds whatever URI was loaded last.
        /// </summary>
        private string currenttheme = defaulttheme;

        #region defines

        /// <summary>
        /// Called twice per lookup: first with a zero pointer so that pdwSize receives the needed
        /// byte count, then with a buffer of that size to receive the table.
        /// </summary>
        [DllImport("IpHlpApi.dll")]
        [return: MarshalAs(UnmanagedType.U4)]
        private static extern int GetIpNetTable(
          IntPtr pIpNetTable,
          [MarshalAs(UnmanagedType.U4)] ref int pdwSize,
          bool bOrder);

        /// <summary>
        /// Sets the length of the inline bPhysAddr array, so it also fixes the struct size that
        /// Marshal.SizeOf uses as the row stride.
        /// </summary>
        const int MAXLEN_PHYSADDR = 8;
        /// <summary>
        /// Expected result of the sizing call, meaning only that the size was written to pdwSize.
        /// </summary>
        const int ERROR_INSUFFICIENT_BUFFER = 122;
        /// <summary>
        /// Returned by the sizing call when the table has no rows; only GetMacAddress treats it as
        /// a normal empty result.
        /// </summary>
        const int ERROR_NO_DATA = 232;

        /// <summary>
        /// Managed copy of one native table row. With sequential layout the fields take 4+4+8+4+4 =
        /// 24 bytes, and the reading loops step through the buffer by that size.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        struct MIB_IPNETROW
        {
            [MarshalAs(UnmanagedType.U4)]
            public uint dwIndex;

            [MarshalAs(UnmanagedType.U4)]
            public uint dwPhysAddrLen;

            [MarshalAs(UnmanagedType.ByValArray, SizeConst = MAXLEN_PHYSADDR)]
            public byte[] bPhysAddr;

            [MarshalAs(UnmanagedType.U4)]
            public uint dwAddr;

            [MarshalAs(UnmanagedType.U4)]
            public uint dwType;
        }
        #endregion


        private IntPtr hwndParent;

        /// <summary>
        /// Fills an MRECT with the client area in pixels; Left and Top come back as 0, so Right and
        /// Bottom are the width and height.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern bool GetClientRect(IntPtr hWnd, out MRECT lpRect);

        /// <summary>
        /// Paired with ReleaseDC in SetupScaling; passing a zero window handle gives the screen's
        /// device context.
        /// </summary>
        [DllImport("User32.dll")]
        private static extern IntPtr GetDC(HandleRef hwnd);

        [DllImport("Gdi32.dll")]
        private static extern int GetDeviceCaps(HandleRef hwnd, int index);

        [DllImport("User32.dll")]
        private static extern bool ReleaseDC(HandleRef hwnd, HandleRef dc);

        /// <summary>
        /// Passed as the out parameter of GetClientRect, so the field order must stay Left, Top,
        /// Right, Bottom.
        /// </summary>
        public struct MRECT
        {
            public int Left;
            public int Top;
            public int Right;
            public int Bottom;
        }
        /// <summary>
        /// The panel that is showing now; every Show* method hides it before putting its own panel
        /// here.
        /// </summary>
        public UIElement dialog;

        /// <summary>
        /// Shared scale transform; SetupScaling puts this same instance into both transform groups,
        /// so one change in MainWindow_SizeChanged rescales the tab control and the Bode plot
        /// together.
        /// </summary>
        private ScaleTransform st;
        /// <summary>
        /// Not assigned anywhere in this class.
        /// </summary>
        private RotateTransform rt;
        /// <summary>
        /// Extra shift applied only to the Bode plot, making up for its margin, which layout does
        /// not scale.
        /// </summary>
        private TranslateTransform tt;
        /// <summary>
        /// mtg is the tab control's group (scale only); btg is the Bode plot's group (scale then
        /// translate).
        /// </summary>
        private TransformGroup mtg
          , btg;
        /// <summary>
        /// Reference client size in device pixels, taken once in SetupScaling; resize ratios are
        /// computed against it.
        /// </summary>
        private MRECT rcOrg;

        /// <summary>
        /// Window rectangle restored from the settings file; Right and Bottom are stored as Left
        /// plus width and Top plus height.
        /// </summary>
        public MRECT rcHostrect;
        /// <summary>
        /// Name of the radio button whose panel was last shown; saved in Main_Closed and looked up
        /// with FindName in Main_Loaded.
        /// </summary>
        public string dspdialog;
        /// <summary>
        /// Tab index kept as text; Main_Loaded turns it into an int, and a null value becomes 0.
        /// </summary>
        public string devicedialog;

        /// <summary>
        /// Tick count of the last full polling pass in OnTimer, kept within 31 bits; it starts at
        /// 0, so the first pass runs once the masked tick count is past 500.
        /// </summary>
        private int iInterval_500ms;
        /// <summary>
        /// Set while the signal-flow panel is polled; the first full pass after that forces every
        /// section to be re-read and recalculated, and then the flag is cleared.
        /// </summary>
        private bool signalflow_window_was_open;
        
        /// <summary>
        /// Number used in the next theme file name; it goes up after each successful load and back
        /// to 0 on failure.
        /// </summary>
        private int themenr;
        private bool enable_events;
        /// <summary>
        /// Device data object from the window resources, shared by reference with every panel set
        /// up in the constructor.
        /// </summary>
        public DEVICE globaldevicedata;
        /// <summary>
        /// Maps channel indices 0 to 5 to a fixed color each; any other index, negative ones
        /// included, gets white.
        /// </summary>
        public static Color GetChannelColor(int c)
        {
            switch (c)
            {
                case 0:
                    return Color.FromRgb(0x03, 0xfe, 0x03);
                case 1:
                    return Color.FromRgb(0xfe, 0x9f, 0x03);
                case 2:
                    return Color.FromRgb(0xfe, 0x03, 0x03);
                case 3:
                    return Color.FromRgb(0xfe, 0xfe, 0x03);
                case 4:
                    return Color.FromRgb(0x03, 0xfe, 0xfe);
                case 5:
                    return Color.FromRgb(0xfe, 0x03, 0xfe);
                default:
                    return Color.FromRgb(0xff, 0xff, 0xff);
            }
        }

        #region network
        /// <summary>
        /// Handler for NetworkAvailabilityChanged that writes the new state to the console; it
        /// casts the event args with as and reads IsAvailable right away.
        /// </summary>
        static void Test(object sender, System.EventArgs e)
        {
            var ea = e as NetworkAvailabilityEventArgs;
            if (ea.IsAvailable)
            {
                Console.WriteLine("Test true");
            }
            else
            {
                Console.WriteLine("Test false");
            }
        }
        /// <summary>
        /// Writes every ARP entry to the console as an IP address and six hex bytes. Any failure,
        /// including an empty table, is thrown as a Win32Exception.
        /// </summary>
        void ArpEntries()
        {
            int bytesNeeded = 0;

            // The sizing call; a zero pointer with a size of 0 should give
            // ERROR_INSUFFICIENT_BUFFER and the needed size.
            int result = GetIpNetTable(IntPtr.Zero, ref bytesNeeded, false);

            if (result != ERROR_INSUFFICIENT_BUFFER)
            {
                throw new Win32Exception(result);
            }

            IntPtr buffer = IntPtr.Zero;
            try
            {
                // Freed in the finally block, so the buffer is released even when the second call
                // or the parsing throws.
                buffer = Marshal.AllocCoTaskMem(bytesNeeded);

                // The table can change between the two calls; if it no longer fits, this returns
                // an error and the method throws.
                result = GetIpNetTable(buffer, ref bytesNeeded, false);

                if (result != 0)
                {
                    throw new Win32Exception(result);
                }

// The buffer starts with a 4-byte row count; the rows follow it, starting at offset 4.
int entries = Marshal.ReadInt32(buffer);

IntPtr currentBuffer = new IntPtr(buffer.ToInt64() + 4);
MIB_IPNETROW[] table = new MIB_IPNETROW[entries];

for (int index = 0; index < entries; index++)
{
    // Row i starts at 4 + i * SizeOf(row); with 24-byte rows, index 2 is read from offset 52.
    table[index] = (MIB_IPNETROW)Marshal.PtrToStructure(new IntPtr(currentBuffer.ToInt64() + (index * Marshal.SizeOf(typeof(MIB_IPNETROW)))), typeof(MIB_IPNETROW));
    // dwAddr is passed as stored straight to the IPAddress constructor, which uses the same byte
    // layout as the native field.
    IPAddress ip = new IPAddress((Int64)table[index].dwAddr);

    IPAddress address = IPAddress.Parse("10.30.2.101");

    // Prints only the first six bytes of bPhysAddr and does not look at dwPhysAddrLen.
    Console.WriteLine("{0} -> {1:x2}:{2:x2}:{3:x2}:{4:x2}:{5:x2}:{6:x2}",
        ip.ToString(),
        table[index].bPhysAddr[0],
        table[index].bPhysAddr[1],
        table[index].bPhysAddr[2],
        table[index].bPhysAddr[3],
        table[index].bPhysAddr[4],
        table[index].bPhysAddr[5]);
}
            }
            finally
            {
                Marshal.FreeCoTaskMem(buffer);
            }
        }

        /// <summary>
        /// Returns the hardware address listed in the ARP table for ipaddress, or "" when the table
        /// is empty, ipaddress does not parse, or no row matches. Other API failures throw a
        /// Win32Exception.
        /// </summary>
        public static string GetMacAddress(string ipaddress)
        {
            int bytesNeeded = 0;

            int result = GetIpNetTable(IntPtr.Zero, ref bytesNeeded, false);

            // An empty table is a normal result here, not an error.
            if (result == ERROR_NO_DATA)
            {
                return "";
            }

            if (result != ERROR_INSUFFICIENT_BUFFER)
            {
                throw new Win32Exception(result);
            }

            IntPtr buffer = IntPtr.Zero;

            try
            {
                buffer = Marshal.AllocCoTaskMem(bytesNeeded);

                result = GetIpNetTable(buffer, ref bytesNeeded, false);

                if (result != 0)
                {
                    throw new Win32Exception(result);
                }

int entries = Marshal.ReadInt32(buffer);

IntPtr currentBuffer = new IntPtr(buffer.ToInt64() + 4);
MIB_IPNETROW[] table = new MIB_IPNETROW[entries];

// Linear scan in table order; the first row whose address matches wins.
for (int index = 0; index < entries; index++)
{
    table[index] = (MIB_IPNETROW)Marshal.PtrToStructure(new IntPtr(currentBuffer.ToInt64() + (index * Marshal.SizeOf(typeof(MIB_IPNETROW)))), typeof(MIB_IPNETROW));
    IPAddress ip = new IPAddress((Int64)table[index].dwAddr);

    IPAddress address;
    // ipaddress is parsed again for each row; if it never parses, no row can match and the method
    // falls through to return "".
    if (IPAddress.TryParse(ipaddress, out address))
    if (ip.Address == address.Address)
    {
        // The format uses arguments 1 to 6 only, so the IP string passed as argument 0 does not
        // appear; the result is six two-digit uppercase hex bytes joined by colons.
        return String.Format("{1:X2}:{2:X2}:{3:X2}:{4:X2}:{5:X2}:{6:X2}",
            ip.ToString(),
            table[index].bPhysAddr[0],
            table[index].bPhysAddr[1],
            table[index].bPhysAddr[2],
            table[index].bPhysAddr[3],
            table[index].bPhysAddr[4],
            table[index].bPhysAddr[5]);
    }
}
            }
            finally
            {
                // Runs after a matching row's string has been built, so the return inside the loop
                // still frees the buffer.
                Marshal.FreeCoTaskMem(buffer);
            }

            return "";

        }
        /// <summary>
        /// Writes each network adapter's description, DNS suffix, DNS flags and status to the
        /// console. Each call also adds Test to NetworkAvailabilityChanged again, so after n calls
        /// Test runs n times per change.
        /// </summary>
        public static void DisplayDnsConfiguration()
        {
            NetworkChange.NetworkAvailabilityChanged += new NetworkAvailabilityChangedEventHandler(Test);

            NetworkInterface[] adapters = NetworkInterface.GetAllNetworkInterfaces();

            foreach (NetworkInterface adapter in adapters)
            {
                IPInterfaceProperties adapterProperties = adapter.GetIPProperties();

                Console.WriteLine(adapter.Description);
                Console.WriteLine("  DNS suffix .............................. : {0}",
                    adapterProperties.DnsSuffix);
                Console.WriteLine("  DNS enabled ............................. : {0}",
                    adapterProperties.IsDnsEnabled);
                Console.WriteLine("  Dynamically configured DNS .............. : {0}",
                    adapterProperties.IsDynamicDnsEnabled);
                Console.WriteLine("  Operational status ...................... : {0}",
                    adapter.OperationalStatus);
            }
            Console.WriteLine();

        }
        #endregion
        /// <summary>
        /// InitializeComponent must come first, because the resource lookup and the named panel
        /// fields exist only after it. FindResource throws if "globaldevicedata" is not defined.
        /// Every panel then gets the same object, so a value one panel edits is the value OnTimer
        /// compares and refreshes.
        /// </summary>
        public MainDSP()
        {
            InitializeComponent();

            // Insert code required on object creation below this point.
            globaldevicedata = (DEVICE)FindResource("globaldevicedata");
            // Back-reference used by the Show* methods and the panels to reach the panel instances
            // through globaldevicedata.mainwindow.
            globaldevicedata.mainwindow = this;

            bodeplot.globaldevicedata = globaldevicedata;
            signalflowwindow.globaldevicedata = globaldevicedata;
            channeleqwindow.globaldevicedata = globaldevicedata;
            channeleqwindow.bodeplot = bodeplot;
            channeleqwindow.eqfilterbank = eqfilterbank;
            linearrayeqwindow.globaldevicedata = globaldevicedata;
            linearrayeqwindow.bodeplot = bodeplot;
            linearrayeqwindow.eqfilterbank = eqfilterbank;
            linearraydelaywindow.globaldevicedata = globaldevicedata;
            linearraydelaywindow.bodeplot = bodeplot;
            channeldelaywindow.globaldevicedata = globaldevicedata;
            channeldelaywindow.bodeplot = bodeplot;
            xoverwindow.globaldevicedata = globaldevicedata;
            xoverwindow.bodeplot = bodeplot;
            firwindow.globaldevicedata = globaldevicedata;
            firwindow.bodeplot = bodeplot;
            dynamicswindow.globaldevicedata = globaldevicedata;
            speakerwindow.globaldevicedata = globaldevicedata;
            speakerwindow.bodeplot = bodeplot;
        }
        /// <summary>
        /// Reads the per-object settings file of key=value lines (maindialog, dspdialog, hostrect)
        /// and sets devicedialog, dspdialog and rcHostrect. Unknown keys are skipped. If the file
        /// is missing or any line fails, the outer catch swallows the error and fields not yet read
        /// keep their earlier values.
        /// </summary>
        public void LoadSettings()
        {
            string filename;
            filename = Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName);
            // The path is built from the executable's folder and the device object's name, the
            // same way as in Main_Closed, so both methods use the same file.
            filename += @"\\Temp\\" + globaldevicedata.objectname + ".ds";
            try
            {
                using (StreamReader sw = new StreamReader(filename))
                {
                // A line is read before EndOfStream is checked, so the loop body runs at least
                // once even for an empty file.
                do
                {
                    DSLine.CLine l = new DSLine.CLine(sw.ReadLine());
                    if (l.GetKeyword() == "maindialog")
                    {
                        devicedialog = l.GetValue();
                    }
                    else if (l.GetKeyword() == "dspdialog")
                    {
                        dspdialog = l.GetValue();
                    }
                    else if (l.GetKeyword() == "hostrect")
                    {
                        // hostrect is written as "x,y,wxh"; splitting on both ',' and 'x' gives
                        // four parts, for example "20,20,842x718" becomes 20, 20, 842, 718.
                        string s = l.GetValue();
                        string[] n;
                        int x, y, w, h;
                        n = s.Split(',', 'x');
                        x = 20;
                        y = 20;
                        w = 842;
                        h = 718;
                        try
                        {
                            x = Convert.ToInt32(n[0]);
                            y = Convert.ToInt32(n[1]);
                            w = Convert.ToInt32(n[2]);
                            h = Convert.ToInt32(n[3]);
                        }
                        catch (SystemException)
                        {
                            x = 20;
                            y = 20;
                            w = 842;
                            h = 718;
                        }
                        // The four values are passed by reference, so CalcRect can change them
                        // before they are stored.
                        CheckWindowPosition.CalcRect(ref x, ref y, ref w, ref h);
                        rcHostrect.Left = x;
                        rcHostrect.Top = y;
                        rcHostrect.Right = rcHostrect.Left + w;
                        rcHostrect.Bottom = rcHostrect.Top + h;
                    }
                } while (!sw.EndOfStream);


                sw.Close();
                }
            }
            catch(Exception )
            { }



        }
        #region silverlight workaround
        private static IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            return IntPtr.Zero;
        }
        #endregion



        /// <summary>
        /// Restores the saved view. The radio button named in dspdialog, or "outputbtn" if that
        /// name is not found, is checked and gets a raised Click, which runs its show_* handler so
        /// the matching panel opens. After that the saved tab is selected and the device IDs are
        /// looked up.
        /// </summary>
        private void Main_Loaded(object sender, RoutedEventArgs e)
        {
            RadioButton rb;
            // The cast throws if the name belongs to an element that is not a RadioButton.
            rb = (RadioButton)FindName(dspdialog);
            if (rb == null)
            {
                rb = (RadioButton)FindName("outputbtn");
            }
            if (rb != null)
            {
                rb.IsChecked = true;
                rb.RaiseEvent( new RoutedEventArgs(System.Windows.Controls.Primitives.ButtonBase.ClickEvent));
            }

            // A null devicedialog becomes 0 through Convert.ToInt32, so a missing settings file
            // selects the first tab.
            tabcontrol.SelectedIndex = Convert.ToInt32(devicedialog);

            linearrayeqwindow.Init();
            channeleqwindow.Init();
            xoverwindow.Init();
            string idstring;

            // Runs for channel index 0 only. Each lookup copies a NUL-terminated parameter name
            // into the shared mr.lParam buffer, sends a FUNCTION request, and reads the ID back
            // from mr.idc.
            for (int i = 0; i < 1; i++)
            {
                // These request fields are set once here and kept by every later call in this
                // method; only the text in lParam and the returned idc change between calls.
                globaldevicedata.mr.request = REQUESTTYPE.FUNCTION;
                globaldevicedata.mr.type = MDATATYPE.TYPE_INT;
                globaldevicedata.mr.idc = 0;
                globaldevicedata.mr.pszKeyword = null;
                idstring = "Ch" + (i + 1) + ".Amplifier" + "\0";
                // Copies as many bytes as the string has characters, trailing "\0" included, which
                // reaches the buffer only when DEVICE.enc gives one byte per character.
                Marshal.Copy(DEVICE.enc.GetBytes(idstring), 0, globaldevicedata.mr.lParam, idstring.Length);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
                // mr.idc is overwritten by each DeviceMessage call, so it must be read right after
                // its own call and before the next lookup.
                globaldevicedata.amplifierid[i] = globaldevicedata.mr.idc;

                idstring = "Ch" + (i + 1) + ".Limiter" + ".Gainreduction" + "\0";
                Marshal.Copy(DEVICE.enc.GetBytes(idstring), 0, globaldevicedata.mr.lParam, idstring.Length);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
                globaldevicedata.limitergainreductionid[i] = globaldevicedata.mr.idc;

                idstring = "ch" + (i + 1) + ".thermolimiter" + "\0";
                Marshal.Copy(DEVICE.enc.GetBytes(idstring), 0, globaldevicedata.mr.lParam, idstring.Length);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
                globaldevicedata.templimitergainreductionid[i] = globaldevicedata.mr.idc;

                idstring = "Ch" + (i + 1) + ".Amplifier" + ".Gain" + "\0";
                Marshal.Copy(DEVICE.enc.GetBytes(idstring), 0, globaldevicedata.mr.lParam, idstring.Length);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
                globaldevicedata.amplifiergainID[i] = globaldevicedata.mr.idc;

                idstring = "Ch" + (i + 1) + ".Channel" + ".Fir" + ".Header" + "\0";
                Marshal.Copy(DEVICE.enc.GetBytes(idstring), 0, globaldevicedata.mr.lParam, idstring.Length);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
                globaldevicedata.firID[i] = globaldevicedata.mr.idc;
            }
            
            // IDs for the whole device rather than for a channel, looked up with the same copy,
            // send, read sequence.
            idstring = "edit" + "\0";
            Marshal.Copy(DEVICE.enc.GetBytes(idstring), 0, globaldevicedata.mr.lParam, idstring.Length);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
            globaldevicedata.editid = globaldevicedata.mr.idc;
            idstring = "dcms.id" + "\0";
            Marshal.Copy(DEVICE.enc.GetBytes(idstring), 0, globaldevicedata.mr.lParam, idstring.Length);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
            globaldevicedata.dcmsidID = globaldevicedata.mr.idc;
            idstring = "dcms.mask" + "\0";
            Marshal.Copy(DEVICE.enc.GetBytes(idstring), 0, globaldevicedata.mr.lParam, idstring.Length);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
            globaldevicedata.dcmsmaskID = globaldevicedata.mr.idc;
            idstring = "dcms.mode" + "\0";
            Marshal.Copy(DEVICE.enc.GetBytes(idstring), 0, globaldevicedata.mr.lParam, idstring.Length);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
            globaldevicedata.dcmsmodeID = globaldevicedata.mr.idc;
            idstring = "AirTemperature" + "\0";
            Marshal.Copy(DEVICE.enc.GetBytes(idstring), 0, globaldevicedata.mr.lParam, idstring.Length);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
            globaldevicedata.delaytempID = globaldevicedata.mr.idc;
        }

        /// <summary>
        /// Driven from outside with wParam and lParam; it always returns 0. About every 500 ms it
        /// does a full polling pass; on every call it updates the dynamics panel's limiter gain
        /// reduction if that panel is visible.
        /// </summary>
        public int OnTimer(int wParam, int lParam)
        {

            var hdev = globaldevicedata.hdev;
            // Tick count masked to 31 bits so that it stays non-negative when
            // Environment.TickCount wraps.
            int tmp = Environment.TickCount & 0x7fffffff;

            // The masked difference also survives the wrap: with tmp = 10 and a last value of
            // 0x7ffffff0, (10 - 0x7ffffff0) & 0x7fffffff = 26, which is not over 500, so the pass
            // waits.
            if (((tmp - iInterval_500ms) & 0x7fffffff) > 500)
            {
                iInterval_500ms = tmp;

                // While the signal-flow panel is visible it gets the whole pass, and the flag
                // makes sure everything is re-read once it is hidden again.
                if (signalflowwindow.IsVisible)
                {
                    signalflowwindow.OnTimer(wParam, lParam);
                    signalflow_window_was_open = true;
                }
                else
                {
                    // rebuild_calc_ch marks a channel whose curves must be recomputed;
                    // rebuild_calc stays false here and only joins the checks.
                    bool rebuild_calc = false;
                    bool[] rebuild_calc_ch = new bool[1];
                    int ch;
                    for (ch = 0; ch < 1; ch++)
                    {
                        #region monitor speaker type

                        // The builder holds the current speaker string and is padded with '\0' up
                        // to 256 characters before the read.
                        sb.Length = 0;
                        sb.Append(globaldevicedata.speaker[ch]);
                        sb.Length = 256;
                        // Throughout this pass, a return of 1 from DeviceMessage is taken to mean
                        // that the target was updated.
                        if (DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, PARAMETER.SPEAKER, ch, 0, sb) == 1)
                        {
                            globaldevicedata.speaker[ch] = sb.ToString();

                            string[] words;
                            words = globaldevicedata.speaker[ch].Split(',');
                            // The speaker value is "name,count". Only a two-part value updates the
                            // count and the loaded speaker; a count below 1 becomes 1, and a
                            // non-numeric count throws out of OnTimer.
                            if (words.Length == 2)
                            {
                                globaldevicedata.nrofspk[ch] = Convert.ToInt32(words[1]);
                                if (globaldevicedata.nrofspk[ch] < 1)
                                {
                                    globaldevicedata.nrofspk[ch] = 1;
                                }


                                // An empty name clears the channel's speaker curve and labels the
                                // model "No Speaker"; any other name loads that speaker file into
                                // the Bode plot.
                                if (words[0] == "")
                                {
                                    this.bodeplot.ClearSpeaker(ch);

                                    globaldevicedata.model[ch] = "No Speaker";
                                }
                                else
                                {
                                    this.bodeplot.LoadSpeakerFile(ch, words[0]);
                                }
                                rebuild_calc_ch[ch] = true;
                            }
                            // Set on any successful read, even when the value does not split into
                            // two parts.
                            speakerwindow.speakerchanged = true;
                        }

                        if (rebuild_calc || rebuild_calc_ch[ch])
                        {
                            bodeplot.CalculateFilter0(DATATYPE.SPEAKER, ch);
                        }
                        #endregion
                    }

                    // If lParam matches the stored fingerprint, and the signal-flow panel was not
                    // just closed, and the speaker did not change, all section reads are skipped
                    // and only the visible panel is ticked.
                    if (globaldevicedata.fingerprint == lParam)
                    {
                        if (!signalflow_window_was_open)
                        {
                            if (!speakerwindow.speakerchanged)
                            {
                                goto pagetick;
                            }
                        }
                    }
                    // The fingerprint is stored before the reads, so the next tick with the same
                    // lParam can skip them.
                    globaldevicedata.fingerprint = lParam;

                    for (ch = 0; ch < 1; ch++)
                    {




                        // Every section below follows the same rule: a changed read, or a forced
                        // pass after signal flow, marks the channel for the final recompute.
                        if (DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, DATATYPE.MROUTING, ch, 0, ref globaldevicedata.routing[ch]) == 1 || signalflow_window_was_open)
                        {
                            rebuild_calc_ch[ch] = true;
                        }
                        

                        // Five line-array EQ bands per channel. A changed band is converted with
                        // the current sample rate and recalculated on its own, and then the
                        // section's combined curve is rebuilt.
                        for (int eqnr = 0; eqnr < 5; eqnr++)
                        {
                            if (DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, DATATYPE.LINEARRAYEQ, ch, eqnr, ref globaldevicedata.linearrayeqarray[ch, eqnr].eq) == 1 || signalflow_window_was_open)
                            {

								globaldevicedata.linearrayeqarray[ch,eqnr].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.linearrayeqarray[ch,eqnr].eq     );
                                this.bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, ch, eqnr);


                                rebuild_calc_ch[ch] = true;
                            }
                        }
                        if (rebuild_calc || rebuild_calc_ch[ch]) { bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, ch); }
                    }
                    for (ch = 0; ch < 1; ch++)
                    {
                        // Same steps for the six channel EQ bands.
                        for (int eqnr = 0; eqnr < 6; eqnr++)
                        {
                            if (DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, DATATYPE.CHANNELEQ, ch, eqnr, ref globaldevicedata.channeleqarray[ch, eqnr].eq) == 1 || signalflow_window_was_open)
                            {

								globaldevicedata.channeleqarray[ch,eqnr].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.channeleqarray[ch,eqnr].eq     );
                                this.bodeplot.CalculateFilter(DATATYPE.CHANNELEQ, ch, eqnr);

                                rebuild_calc_ch[ch] = true;
                            }
                        }
                        if (rebuild_calc || rebuild_calc_ch[ch])
                        { bodeplot.CalculateFilter0(DATATYPE.CHANNELEQ, ch); }
                    }

                    for (ch = 0; ch < 1; ch++)
                    {
                        // Delay changes only mark the channel; the delay sections get no
                        // recalculation of their own.
                        if (DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, DATATYPE.LINEARRAYDELAY, ch, 0, ref globaldevicedata.linearraydelay[ch]) == 1 || signalflow_window_was_open)
                        {
                            rebuild_calc_ch[ch] = true;
                        }
                    }
                    for (ch = 0; ch < 1; ch++)
                    {
                        if (DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, DATATYPE.CHANNELDELAY, ch, 0, ref globaldevicedata.channeldelay[ch]) == 1 || signalflow_window_was_open)
                        {
                            rebuild_calc_ch[ch] = true;
                        }
                    }
                    for (ch = 0; ch < 1; ch++)
                    {

                        // A changed crossover is converted with the sample rate, and then both of
                        // its filters, indices 0 and 1, are recalculated.
                        if (DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, DATATYPE.MXOVER, ch, 0, ref globaldevicedata.xoverarray[ch].xoverex) == 1 || signalflow_window_was_open)
                        {


							globaldevicedata.xoverarray[ch].Parameter(bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[ch].xoverex   );

                            bodeplot.CalculateFilter(DATATYPE.MXOVER, ch, 0);
                            bodeplot.CalculateFilter(DATATYPE.MXOVER, ch, 1);
                            
                            rebuild_calc_ch[ch] = true;
                        }
                        if (rebuild_calc || rebuild_calc_ch[ch])
                        {
                            bodeplot.CalculateFilter0(DATATYPE.MXOVER, ch);
                        }
                    }

                    for (ch = 0; ch < 1; ch++)
                    {
                        // The FIR curve is rebuilt when either the bypass flag or the FIR header
                        // changes; a nonzero firbypass is passed as true.
                        bool rebuild = false;
                        
                        if (DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, PARAMETER.FIRBYPASS, ch, 0, ref globaldevicedata.firbypass[ch]) == 1 || signalflow_window_was_open)
                        {
                            rebuild = true;
                        }

                        if (DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, DATATYPE.FIRHEADER, ch, 0, ref globaldevicedata.firparameter[ch].firheader) == 1 || signalflow_window_was_open)
                        {
                            rebuild = true;
                        }
                        if (rebuild)
                        {
                            bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, ch, (globaldevicedata.firbypass[ch] != 0));
						                            rebuild_calc_ch[ch] = true;
                        }

                        if (rebuild_calc || rebuild_calc_ch[ch])

                        {
                            bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, ch);
                        }
                    }

                    for (ch = 0; ch < 1; ch++)
                    {
                        // Mute and trim changes only mark the channel for the combined recompute
                        // below.
                        if (DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, PARAMETER.MUTE, ch, 0, ref globaldevicedata.mute[ch]) == 1 || signalflow_window_was_open)
                        {
                            rebuild_calc_ch[ch] = true;
                        }
                        
                        if( DeviceInterface.DeviceMessage(hdev , REQUESTTYPE.READ , PARAMETER.TRIM , ch , 0, ref globaldevicedata.xoverarray[ch].xoverex.trim )==1 || signalflow_window_was_open )
                        {
                            rebuild_calc_ch[ch] = true;
                        }
                        
                    }

                    // Last step for each marked channel: rebuild the overall response and refresh
                    // the plotted line.
                    for (ch = 0; ch < 1; ch++)
                    {
                        if (rebuild_calc || rebuild_calc_ch[ch])
                        {
                            bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, ch);
                            bodeplot.UpdatePolyLine0(ch);
                        }
                    }

                    // Both the early skip and the full pass end here; only the first visible panel
                    // in this order gets its OnTimer call.
                    pagetick:
                    if (dynamicswindow.IsVisible)
                    {
                        dynamicswindow.OnTimer(wParam, lParam);
                    }
                    else if (xoverwindow.IsVisible)
                    {
                        xoverwindow.OnTimer(wParam, lParam);
                    }
                    else if (firwindow.IsVisible)
                    {
                        firwindow.OnTimer(wParam, lParam);
                    }
                    else if (speakerwindow.IsVisible)
                    {
                        speakerwindow.OnTimer(wParam, lParam);
                    }
                    else if (linearrayeqwindow.IsVisible)
                    {
                        linearrayeqwindow.OnTimer(wParam, lParam);
                    }
                    else if (channeleqwindow.IsVisible)
                    {
                        channeleqwindow.OnTimer(wParam, lParam);
                    }
                    else if (channeldelaywindow.IsVisible)
                    {
                        channeldelaywindow.OnTimer(wParam, lParam);
                    }
                    else if (linearraydelaywindow.IsVisible)
                    {
                        linearraydelaywindow.OnTimer(wParam, lParam);
                    }
               



                    // The forced full pass happens only once per closing of the signal-flow panel.
                    if (signalflow_window_was_open)
                    {
                        signalflow_window_was_open = false;
                    }
                }
            }

            // Outside the 500 ms throttle, so the limiter display is updated on every timer call.
            if (dynamicswindow.IsVisible)
            {
                dynamicswindow.OnLimiterGainReduction(wParam, lParam);
            }


            return 0;
        }
        /// <summary>
        /// Shows the signal-flow panel in place of the current one and hides the Bode plot and the
        /// filter bank. It also records the sender's name so Main_Closed saves this view.
        /// </summary>
        private void show_signalflow(object sender, RoutedEventArgs e)
        {

            Control c = sender as Control;
            dspdialog = c.Name;
            if (dialog != null)
            {
                dialog.Visibility = Visibility.Hidden;
            }
            dialog = signalflowwindow;
            signalflowwindow.Visibility = Visibility.Visible;
            bodeplot.Visibility = Visibility.Hidden;
            eqfilterbank.Visibility = Visibility.Hidden;
        }

        /// <summary>
        /// Shows the channel EQ panel for channel c and routes Bode plot notifications to that
        /// panel; the delegate is replaced, not added to, so only the latest panel gets them.
        /// </summary>
        public void ShowSpeakerEQDialog(int c)
        {
            if (dialog != null)
            {
                dialog.Visibility = Visibility.Hidden;
            }
            dialog = channeleqwindow;
            globaldevicedata.mainwindow.channeleqwindow.Channel = c;
            channeleqwindow.Visibility = Visibility.Visible;
            bodeplot.BodeplotNotify = new Bodeplot.BodeplotNotifier(channeleqwindow.BodeplotNotify);
        }
        /// <summary>
        /// Reuses the panel's current Channel, so switching panels keeps the selected channel.
        /// </summary>
        private void show_channeleq(object sender, RoutedEventArgs e)
        {
            Control c = sender as Control;
            dspdialog = c.Name;
            ShowSpeakerEQDialog(globaldevicedata.mainwindow.channeleqwindow.Channel);
        }

        /// <summary>
        /// Same swap for the line-array EQ panel, which also takes over the Bode plot
        /// notifications.
        /// </summary>
        public void ShowArrayEQDialog(int c)
        {
            if (dialog != null)
            {
                dialog.Visibility = Visibility.Hidden;
            }
            dialog = linearrayeqwindow;
            linearrayeqwindow.Visibility = Visibility.Visible;
            globaldevicedata.mainwindow.linearrayeqwindow.Channel = c;
            bodeplot.BodeplotNotify = new Bodeplot.BodeplotNotifier(linearrayeqwindow.BodeplotNotify);

        }
        private void show_arrayeq(object sender, RoutedEventArgs e)
        {
            Control c = sender as Control;
            dspdialog = c.Name;
            ShowArrayEQDialog(globaldevicedata.mainwindow.linearrayeqwindow.Channel);
        }
        /// <summary>
        /// Delay panels hide the Bode plot and the filter bank and leave the notification delegate
        /// as it is.
        /// </summary>
        public void ShowArrayDelayDialog()
        {
            if (dialog != null)
            {
                dialog.Visibility = Visibility.Hidden;
            }
            dialog = linearraydelaywindow;
            linearraydelaywindow.Visibility = Visibility.Visible;
            bodeplot.Visibility = Visibility.Hidden;
            eqfilterbank.Visibility = Visibility.Hidden;
        }
        private void show_arraydelay(object sender, RoutedEventArgs e)
        {
            Control c = sender as Control;
            dspdialog = c.Name;
            ShowArrayDelayDialog();
        }

        public void ShowSpeakerDelayDialog()
        {
            if (dialog != null)
            {
                dialog.Visibility = Visibility.Hidden;
            }
            dialog = channeldelaywindow;
            channeldelaywindow.Visibility = Visibility.Visible;
            bodeplot.Visibility = Visibility.Hidden;
            eqfilterbank.Visibility = Visibility.Hidden;
        }
        private void show_channeldelay(object sender, RoutedEventArgs e)
        {
            Control c = sender as Control;
            dspdialog = c.Name;
            ShowSpeakerDelayDialog();
        }

        /// <summary>
        /// The crossover panel hides only the filter bank and takes over the Bode plot
        /// notifications.
        /// </summary>
        public void ShowXOverDialog(int c)
        {
            if (dialog != null)
            {
                dialog.Visibility = Visibility.Hidden;
            }
            dialog = xoverwindow;
            xoverwindow.Visibility = Visibility.Visible;
            eqfilterbank.Visibility = Visibility.Hidden;
            bodeplot.BodeplotNotify = new Bodeplot.BodeplotNotifier(xoverwindow.BodeplotNotify);

            globaldevicedata.mainwindow.xoverwindow.Channel = c;
        }
        private void show_xover(object sender, RoutedEventArgs e)
        {
            Control c = sender as Control;
            dspdialog = c.Name;
            ShowXOverDialog(globaldevicedata.mainwindow.xoverwindow.Channel);
        }

        /// <summary>
        /// The dynamics panel hides both the plot and the filter bank; OnTimer also feeds it
        /// limiter data on every call while it is visible.
        /// </summary>
        public void ShowDynamicsDialog(int c)
        {
            if (dialog != null)
            {
                dialog.Visibility = Visibility.Hidden;
            }
            dialog = dynamicswindow;
            dynamicswindow.Visibility = Visibility.Visible;
            eqfilterbank.Visibility = Visibility.Hidden;
            bodeplot.Visibility = Visibility.Hidden;
            globaldevicedata.mainwindow.dynamicswindow.Channel = c;
        }
        private void show_dynamics(object sender, RoutedEventArgs e)
        {
            Control c = sender as Control;
            dspdialog = c.Name;
            ShowDynamicsDialog(globaldevicedata.mainwindow.dynamicswindow.Channel);
        }

        /// <summary>
        /// The FIR panel hides the filter bank and takes over the Bode plot notifications.
        /// </summary>
        public void ShowFIRDialog(int c)
        {
            if (dialog != null)
            {
                dialog.Visibility = Visibility.Hidden;
            }
            dialog = firwindow;
            firwindow.Visibility = Visibility.Visible;
            eqfilterbank.Visibility = Visibility.Hidden;
            bodeplot.BodeplotNotify = new Bodeplot.BodeplotNotifier(firwindow.BodeplotNotify);

            globaldevicedata.mainwindow.firwindow.Channel = c;
        }
        private void show_fir(object sender, RoutedEventArgs e)
        {
            Control c = sender as Control;
            dspdialog = c.Name;
            ShowFIRDialog(globaldevicedata.mainwindow.firwindow.Channel);
        }
        /// <summary>
        /// Sends DONE to the device and zeroes hdev, so it is not sent twice. It then writes the
        /// settings in the format LoadSettings reads, for example "hostrect=20,20,842x718". Any
        /// write error is ignored.
        /// </summary>
        private void Main_Closed(object sender, EventArgs e)
        {
            if (globaldevicedata.hdev != 0)
            {
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.DONE, DATATYPE.MASTEREQ, 0, 0, 0);
                globaldevicedata.hdev = 0;
            }
            string filename;
            filename = Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName);
            filename += @"\\Temp\\" + globaldevicedata.objectname + ".ds";
            try
            {
                StreamWriter sw = new StreamWriter(filename);
                sw.WriteLine("maindialog=" + tabcontrol.SelectedIndex);
                sw.WriteLine("dspdialog=" + dspdialog);
                // Width and height are joined with 'x' so that LoadSettings' split on ',' and 'x'
                // gives four numbers.
                sw.WriteLine("hostrect=" + (int)Left + "," + (int)Top + "," + (int)ActualWidth + "x" + (int)ActualHeight);
                sw.Close();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Replaces the RenderTransform on both elements, which drops the groups from SetupScaling,
        /// so later resizes no longer scale them.
        /// </summary>
        private void ZoomButton_Click(object sender, RoutedEventArgs e)
        {
            tabcontrol.RenderTransform = new ScaleTransform(0.5, 0.5);
            bodeplot.RenderTransform = new ScaleTransform(0.5, 0.5);
        }

        /// <summary>
        /// Skews both elements by 20 degrees on each axis around the point (50, 50), also replacing
        /// the scaling groups.
        /// </summary>
        private void SkewButton_Click(object sender, RoutedEventArgs e)
        {
            tabcontrol.RenderTransform = new SkewTransform(20, 20, 50, 50);
            bodeplot.RenderTransform = new SkewTransform(20, 20, 50, 50);
        }
        /// <summary>
        /// Relative source string compared with each merged dictionary's Source text to find the
        /// theme to replace.
        /// </summary>
        private static String defaulttheme = "XAMLs/Theme.xaml";
        /// <summary>
        /// Finds the merged dictionary whose source equals currenttheme and replaces it with
        /// Theme{themenr}.xaml from the site of origin, for example Theme0.xaml, labelled "Theme
        /// 0", with themenr then set to 1. If loading fails, the packaged default theme is added
        /// and the counter resets. If no dictionary matches, nothing changes.
        /// </summary>
        private void ThemeButton_Click(object sender, RoutedEventArgs e)
        {
            Application app = Application.Current;
            Assembly exe = Assembly.GetEntryAssembly();
            Assembly caller = Assembly.GetCallingAssembly();
            Assembly objexecutingassemblyinfo = Assembly.GetExecutingAssembly();

            Type[] types = objexecutingassemblyinfo.GetTypes();
            Type type = objexecutingassemblyinfo.GetType("DSPControllerUI.Main");


            for (int i = 0; i < Resources.MergedDictionaries.Count; i++)
            {

                Resources.MergedDictionaries[i].Source.ToString();
                if (Resources.MergedDictionaries[i].Source.ToString().CompareTo(currenttheme) == 0)
                {

                    currenttheme = @"pack://siteoforigin:,,,/Controls.NET/Themes/Theme" + themenr + ".xaml";
                    try
                    {
                        // The old dictionary is removed before the new one loads, so on failure
                        // the catch adds the default to take its place.
                        Resources.MergedDictionaries.RemoveAt(i);
                        ResourceDictionary resources = new ResourceDictionary();
                        // Setting Source loads the dictionary at once, so a missing or invalid
                        // file throws here and takes the catch path.
                        resources.Source = new Uri(currenttheme, UriKind.Absolute);
                        Resources.MergedDictionaries.Add(resources);
                        themebutton.Content = "Theme " + themenr;
                        themenr++;
                    }
                    catch (Exception )
                    {
                        themebutton.Content = "Themechange";
                        ResourceDictionary resources = new ResourceDictionary();
                        currenttheme = @"pack://application:,,,/DSPControllerUI;component/XAMLs/Theme.xaml";
                        themenr = 0;
                        resources.Source = new Uri(currenttheme, UriKind.Absolute);
                        Resources.MergedDictionaries.Add(resources);

                        break;
                    }
                    break;
                }
            }
        }


        private void tabcontrol_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
        }


        private void MainWindow_MouseDown(object sender, MouseButtonEventArgs e)
        {

        }

        /// <summary>
        /// Runs only once, while st is still null. It works out the display DPI, builds the
        /// transform groups, records the reference size in device pixels and attaches the groups to
        /// the tab control and the Bode plot.
        /// </summary>
        public void SetupScaling()
        {
            if (st == null)
            {
	            int dpiX = 96;
	            int dpiY = 96;
                if (Application.Current != null)
                {
                    Window mainwindow = Application.Current.MainWindow;
                    PresentationSource source = PresentationSource.FromVisual(mainwindow);
                    // DPI comes from the composition target's device transform, for example M11 =
                    // 1.5 gives 144.
                    Matrix matrix = source.CompositionTarget.TransformToDevice;
                    dpiX = (int)(96 * matrix.M11);
                    dpiY = (int)(96 * matrix.M22);
                }
                else
                {
                    // Without a WPF application, DPI is read from the screen device context at
                    // indices 88 and 90, and the context is released right after.
                    HandleRef hwnd = new HandleRef(null, IntPtr.Zero);
                    HandleRef hdc = new HandleRef(null, GetDC(hwnd));
                    dpiX = GetDeviceCaps(hdc, 88);
                    dpiY = GetDeviceCaps(hdc, 90);
                    ReleaseDC(hwnd, hdc);
                }
                tt = new TranslateTransform(0.0, 0.0);
                st = new ScaleTransform(1.0, 1.0);
                mtg = new TransformGroup();
                mtg.Children.Add(st);

                btg = new TransformGroup();
                btg.Children.Add(st);
                btg.Children.Add(tt);

                // maingrid.Width is cut to an int before the integer math: a width of 842 at 144
                // DPI gives 842 * 144 / 96 = 1263.
                rcOrg.Right = (int)maingrid.Width * dpiX / 96;
                rcOrg.Bottom = (int)maingrid.Height * dpiY / 96;


                tabcontrol.RenderTransform = mtg;
                bodeplot.RenderTransform = btg;
            }

        }
        /// <summary>
        /// Scales the layout by the ratio of the current client size to rcOrg; for example, a
        /// client width of 1263 against 842 gives sx = 1.5. Before SetupScaling has run, st and tt
        /// are null, and the exception that follows is swallowed, so the resize is ignored.
        /// </summary>
        private void MainWindow_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            MRECT rcClient;

            GetClientRect(new System.Windows.Interop.WindowInteropHelper(this).Handle, out rcClient);
            try
            {
                double sx = (double)rcClient.Right / (double)rcOrg.Right;
                double sy = (double)rcClient.Bottom / (double)rcOrg.Bottom;
                st.ScaleX = sx;
                st.ScaleY = sy;

                // The plot's margin is laid out unscaled, so the translation adds what the margin
                // would gain when scaled: a left margin of 10 with sx = 1.5 gives tt.X = 5.
                tt.X = (sx * bodeplot.Margin.Left) - bodeplot.Margin.Left;
                tt.Y = (sy * bodeplot.Margin.Top) - bodeplot.Margin.Top;
            }
            catch( Exception )
            {

        }

        }

    }
}
