/*
 * Runs the main window of a WPF controller for a six-output DSP device. The constructor takes the
 * shared DEVICE object from the window resources and gives it, along with the shared bodeplot and
 * eqfilterbank, to every page control. LoadSettings reads the last tab, the last page button and
 * the window rectangle from a per-object .ds file, and Main_Closed writes them back. Main_Loaded
 * restores that page and resolves named device functions into numeric ids. OnTimer polls device
 * parameters at most every 500 ms, rebuilds the plotted filter curves and ticks whichever page is
 * visible. The Show* methods keep exactly one page visible through the dialog field.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Markup;
using System.Windows.Media;

using CHECK = QuasaRel.CheckWindowPosition;

namespace DSPControllerUI
{
    public partial class Main : Window
    {
        #region Used to retrieve list of Ethernet addresses

        // The size of a MAC address in bytes.
        private const int MAXLEN_PHYSADDR = 8;

        // The error code for any function when a buffer is too small.
        private const int ERROR_INSUFFICIENT_BUFFER = 122;
        /// <summary>
        /// Result code that GetIpNetTable returns when the table has no entries; GetMacAddress
        /// turns it into an empty result instead of an exception.
        /// </summary>
        private const int ERROR_NO_DATA = 232;

        /// <summary>
        /// Managed copy of one native ARP table row. Fields must keep this order and these sizes,
        /// because Marshal.SizeOf of this struct is the stride used to step through the rows in the
        /// native buffer.
        /// </summary>
        private struct MIB_IPNETROW
        {
            [MarshalAs(UnmanagedType.U4)]
            public uint dwIndex;
            [MarshalAs(UnmanagedType.U4)]
            public uint dwPhysAddrLen;
            /// <summary>
            /// The inline array is a fixed 8 bytes whatever dwPhysAddrLen says; the readers below
            /// only print the first six.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = MAXLEN_PHYSADDR)]
            public byte[] bPhysAddr;
            [MarshalAs(UnmanagedType.U4)]
            public uint dwAddr;
            [MarshalAs(UnmanagedType.U4)]
            public uint dwType;
        };
        #endregion

        /// <summary>
        /// The page currently shown. Each Show* method collapses it before replacing it. It stays
        /// null until the first page is shown.
        /// </summary>
        public UIElement dialog;
        /// <summary>
        /// Null until SetupScaling runs, and that method uses this null as its "not yet set up"
        /// test. The same instance is a child of both groups, so resizing sets one scale for the
        /// tab control and the plot.
        /// </summary>
        private ScaleTransform st;
        /// <summary>
        /// Shifts only the bode plot (it is in btg, not mtg), to make up for its margin after
        /// scaling.
        /// </summary>
        private TranslateTransform tt;
        /// <summary>
        /// mtg holds only the scale and goes on the tab control; btg holds scale then translate and
        /// goes on the bode plot.
        /// </summary>
        private TransformGroup mtg, btg;

        /// <summary>
        /// Same layout as the Win32 RECT, four 32-bit ints in this order, so GetClientRect can
        /// write straight into it.
        /// </summary>
        public struct MRECT
        {
            public int Left;
            public int Top;
            public int Right;
            public int Bottom;
        }
        /// <summary>
        /// Only Right and Bottom are set, by SetupScaling: the design size of maingrid in device
        /// pixels, used as the denominator of the resize scale.
        /// </summary>
        MRECT rcOrg;
        /// <summary>
        /// Filled by LoadSettings from the saved "hostrect" line; Right and Bottom are computed as
        /// left plus width and top plus height.
        /// </summary>
        public MRECT rcHostrect;

        /// <summary>
        /// The one device state object shared by this window and every page; it is taken from the
        /// window resources in the constructor.
        /// </summary>
        public DEVICE globaldevicedata;

        /// <summary>
        /// Returns the client area in device pixels with Left and Top at zero, so Right and Bottom
        /// act as width and height in MainWindow_SizeChanged.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern bool GetClientRect(IntPtr hWnd, out MRECT lpRect);

        /// <summary>
        /// Used in two calls: first with a null buffer so pdwSize receives the required size, then
        /// with a buffer of that size.
        /// </summary>
        [DllImport("IpHlpApi.dll")]
        [return: MarshalAs(UnmanagedType.U4)]
        static extern int GetIpNetTable(IntPtr pIpNetTable,
              [MarshalAs(UnmanagedType.U4)] ref int pdwSize, bool bOrder);

        /// <summary>
        /// GetDC, GetDeviceCaps and ReleaseDC read the screen DPI in SetupScaling when there is no
        /// WPF application object to ask.
        /// </summary>
        [DllImport("User32.dll")]
        static extern IntPtr GetDC(HandleRef hwnd);
        [DllImport("Gdi32.dll")]
        static extern int GetDeviceCaps(HandleRef hwnd, int index);
        [DllImport("User32.dll")]
        static extern bool ReleaseDC(HandleRef hwnd, HandleRef dc);

        /// <summary>
        /// Source string that ThemeButton_Click first looks for among the merged dictionaries. The
        /// first click only swaps a theme if a merged dictionary's Source prints exactly as this
        /// text.
        /// </summary>
        static private string defaulttheme = "../XAMLs/Theme.xaml";

        /// <summary>
        /// Maps channel indexes 0 to 5 to six fixed colours. Any other value, negative ones
        /// included, falls through to white; for example 2 gives (254, 3, 3).
        /// </summary>
        public static Color GetChannelColor(int c)
        {
            switch (c) {
            case 0:
                return System.Windows.Media.Color.FromRgb(3, 254, 3);

            case 1:
                return System.Windows.Media.Color.FromRgb(254, 159, 3);

            case 2:
                return System.Windows.Media.Color.FromRgb(254, 3, 3);

            case 3:
                return System.Windows.Media.Color.FromRgb(254, 254, 3);

            case 4:
                return System.Windows.Media.Color.FromRgb(3, 254, 254);

            case 5:
                return System.Windows.Media.Color.FromRgb(254, 3, 254);
            }
            return System.Windows.Media.Color.FromRgb(255, 255, 255);
        }

        /// <summary>
        /// Reused buffer for the speaker string read in OnTimer, so each tick does not allocate a
        /// new one.
        /// </summary>
        StringBuilder sb = new StringBuilder();
        /// <summary>
        /// dspdialog holds the Name of the control that last opened a page, and Main_Loaded uses
        /// FindName on it. devicedialog holds the selected tab index as text.
        /// </summary>
        public string dspdialog, devicedialog;
        /// <summary>
        /// TickCount, masked to 31 bits, of the last time the slow polling block in OnTimer ran.
        /// </summary>
        int iInterval_500ms;
        /// <summary>
        /// Set when the signal-flow page took the last tick. On the next polling pass every read is
        /// then treated as changed, so all curves are rebuilt; the flag is cleared at the end of
        /// that pass.
        /// </summary>
        private bool signalflow_window_was_open;
        /// <summary>
        /// Starts as the relative default theme; after a successful switch it holds the absolute
        /// URI of the theme now loaded.
        /// </summary>
        string currenttheme = defaulttheme;

        /// <summary>
        /// The order matters: InitializeComponent creates the named page controls and the resource,
        /// and the resource must be found before any page receives it. FindResource throws if no
        /// resource has that key.
        /// </summary>
        public Main()
        {
            // Build the Window
            this.InitializeComponent();

            // Initialize the Device Object.
            this.globaldevicedata = ((DEVICE)(this.FindResource("globaldevicedata")));
            // Back-reference so code holding only the device object can reach this window.
            this.globaldevicedata.mainwindow = this;

            // Each page needs globaldevicedata before its Init or OnTimer runs. Pages that draw
            // responses also share the single bodeplot, and the EQ pages also share eqfilterbank.
            bodeplot.globaldevicedata = globaldevicedata;
            configurationwindow.globaldevicedata = globaldevicedata;
            signalflowwindow.globaldevicedata = globaldevicedata;

            mastereqwindow.globaldevicedata = globaldevicedata;
            mastereqwindow.bodeplot = bodeplot;
            mastereqwindow.eqfilterbank = eqfilterbank;

            channeleqwindow.globaldevicedata = globaldevicedata;
            channeleqwindow.bodeplot = bodeplot;
            channeleqwindow.eqfilterbank = eqfilterbank;

            linearrayeqwindow.globaldevicedata = globaldevicedata;
            linearrayeqwindow.bodeplot = bodeplot;
            linearrayeqwindow.eqfilterbank = eqfilterbank;

            graphiceqwindow.globaldevicedata = globaldevicedata;
            graphiceqwindow.bodeplot = bodeplot;

            masterdelaywindow.globaldevicedata = globaldevicedata;
            masterdelaywindow.bodeplot = bodeplot;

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

            supervisionwindow.globaldevicedata = globaldevicedata;
            frontpanelaccesswindow.globaldevicedata = globaldevicedata;
        }

        /// <summary>
        /// Restores the tab, the page and the window rectangle saved by Main_Closed. Main_Loaded
        /// reads dspdialog and devicedialog, so this has to run before the window loads. A missing
        /// or unreadable file is ignored, and the fields keep their current values.
        /// </summary>
        public void LoadSettings()
        {
            // Builds the same path that Main_Closed writes to: a Temp folder next to the
            // executable, with a file named after the device object and ending in .ds.
            string fullfilename = System.IO.Path.GetDirectoryName(System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName);

            fullfilename = fullfilename + "\\\\Temp\\\\" + this.globaldevicedata.objectname + ".ds";
            try {
                using (System.IO.StreamReader file = new System.IO.StreamReader(fullfilename)) {
                // Each line is split by CLine into a keyword and a value. Keywords not listed here
                // are skipped, and a later line with the same keyword overwrites the earlier one.
                do {
                    DSLine.CLine l = new DSLine.CLine(file.ReadLine());

                    if (l.GetKeyword() == "maindialog") {
                        this.devicedialog = l.GetValue();
                    } else if (l.GetKeyword() == "dspdialog") {
                        this.dspdialog = l.GetValue();
                    } else if (l.GetKeyword() == "hostrect") {
                        // Matches the "left,top,widthxheight" text written on close; for example
                        // "20,20,842x718" splits into the four numbers 20, 20, 842 and 718.
                        string[] numbers = l.GetValue().Split(',', 'x');

                        int winleft = 20;
                        int wintop = 20;
                        int winwidth = 842;
                        int winheight = 718;
                        // Too few fields (IndexOutOfRangeException), non-numeric text
                        // (FormatException) or out-of-range numbers (OverflowException) are all
                        // SystemExceptions. In each case all four values go back to the defaults,
                        // so one rectangle never mixes parsed and default parts.
                        try {
                            winleft = Convert.ToInt32(numbers[0]);
                            wintop = Convert.ToInt32(numbers[1]);
                            winwidth = Convert.ToInt32(numbers[2]);
                            winheight = Convert.ToInt32(numbers[3]);
                        } catch (System.SystemException) {
                            winleft = 20;
                            wintop = 20;
                            winwidth = 842;
                            winheight = 718;
                        }
                        // CHECK.CalcRect receives all four values by reference and may change them
                        // before they are stored.
                        CHECK.CalcRect(ref winleft, ref wintop, ref winwidth, ref winheight);

                        // Converts position and size into edges; for example 20, 20, 842, 718
                        // gives Right 862 and Bottom 738.
                        rcHostrect.Left = winleft;
                        rcHostrect.Top = wintop;
                        rcHostrect.Right = rcHostrect.Left + winwidth;
                        rcHostrect.Bottom = rcHostrect.Top + winheight;
                    }
                } while (!file.EndOfStream);
                file.Close();
                }
            } catch (System.Exception) {
            }
        }

        /// <summary>
        /// Handler that DisplayDnsConfiguration registers for
        /// NetworkChange.NetworkAvailabilityChanged; it prints the new availability to the console.
        /// </summary>
        private static void Test(object sender, EventArgs e)
        {
            var f = e as System.Net.NetworkInformation.NetworkAvailabilityEventArgs;

            if (f.IsAvailable) {
                Console.WriteLine("Test true");
            } else {
                Console.WriteLine("Test false");
            }
        }

        /// <summary>
        /// Prints every ARP table entry to the console as an IPv4 address and six hex bytes. It
        /// uses the same two-call GetIpNetTable pattern and buffer walk as GetMacAddress.
        /// </summary>
        private void ArpEntries()
        {
            int len = 0;

            // The first call passes no buffer and zero size. It is expected to fail with
            // ERROR_INSUFFICIENT_BUFFER and write the needed byte count into len; any other
            // result, including an empty table, throws here.
            int i = GetIpNetTable(IntPtr.Zero, ref len, false);

            if (i != ERROR_INSUFFICIENT_BUFFER) {
                // Error!
                throw new Win32Exception(i);
            }

            // Kept outside the try so the finally block can always free it.
            IntPtr addr = IntPtr.Zero;

            try {
                // Allocate the memory, do it in a try/finally block, to ensure
                // that it is released.
                addr = Marshal.AllocCoTaskMem(len);

                // Obtain the sorted list of IP address to physical address mapping.
                i = GetIpNetTable(addr, ref len, false);

                // The second call can still fail, for example if the table grew between the two
                // calls. Any nonzero result throws, and the finally block still frees the buffer.
                if (i != 0) {
                    // Error!
                    throw new Win32Exception(i);
                }

                // The native table starts with a 32-bit row count, and the rows follow it back to
                // back.
                int nrofentries = Marshal.ReadInt32(addr);

                // Skips the 4-byte count to reach the first row.
                IntPtr p = new IntPtr(addr.ToInt64() + 4);

                MIB_IPNETROW[] ents = new MIB_IPNETROW[nrofentries];
                for (int j = 0; j < nrofentries; j++) {
                    // Row j starts j strides past the first row. With the layout above the stride
                    // is 24 bytes (four uints plus the 8-byte array), so row 2 starts 48 bytes in.
                    ents[j] = (MIB_IPNETROW)Marshal.PtrToStructure(
                        new IntPtr(p.ToInt64() + (j * Marshal.SizeOf(typeof(MIB_IPNETROW)))),
                        typeof(MIB_IPNETROW)
                        );
                    // Builds the address from the raw 32-bit dwAddr of the row.
                    var ipAddress = new IPAddress(ents[j].dwAddr);

                    var ThatIP = IPAddress.Parse("10.30.2.101");

                    // Prints the first six bytes of the physical address as lower-case two-digit
                    // hex, separated by colons.
                    Console.WriteLine("{0} -> {1:x2}:{2:x2}:{3:x2}:{4:x2}:{5:x2}:{6:x2}", ipAddress.ToString(), ents[j].bPhysAddr[0], ents[j].bPhysAddr[1], ents[j].bPhysAddr[2], ents[j].bPhysAddr[3], ents[j].bPhysAddr[4], ents[j].bPhysAddr[5]);
                }
            } finally {
                // Release the memory.
                Marshal.FreeCoTaskMem(addr);
            }
        }

        /// <summary>
        /// Returns the physical address of the IP address specified.
        /// </summary>
        /// <param name="ipaddress">An IP address.</param>
        /// <returns>The physical address as colon-separated hex bytes, or an empty string if not found.</returns>
        public static string GetMacAddress(string ipaddress)
        {
            // Two-call pattern: learn the required size first, then fetch the table into a buffer
            // of that size.
            int len = 0;

            int i = GetIpNetTable(IntPtr.Zero, ref len, false);
            // An empty ARP table counts as "not found" here, where ArpEntries would throw.
            if (i == ERROR_NO_DATA) {
                return "";
            }
            // Every other first-call result except "buffer too small" is treated as an error.
            if (i != ERROR_INSUFFICIENT_BUFFER) {
                // Error!
                throw new Win32Exception(i);
            }

            IntPtr addr = IntPtr.Zero;

            try {
                // Allocate the memory, do it in a try/finally block, to ensure
                // that it is released.
                addr = Marshal.AllocCoTaskMem(len);

                // Obtain the sorted list of IP address to physical address mapping.
                i = GetIpNetTable(addr, ref len, false);
                // A nonzero second result throws, and the finally block still frees the buffer.
                if (i != 0) {
                    // Error!
                    throw new Win32Exception(i);
                }

                // 32-bit row count at the start of the buffer; rows follow right after it.
                int entries = Marshal.ReadInt32(addr);

                IntPtr p = new IntPtr(addr.ToInt64() + 4);

                // Rows are copied into managed structs one at a time, and the search stops at the
                // first match.
                MIB_IPNETROW[] ents = new MIB_IPNETROW[entries];
                for (int j = 0; j < entries; j++) {
                    ents[j] = (MIB_IPNETROW)Marshal.PtrToStructure(
                        new IntPtr(p.ToInt64() + (j * Marshal.SizeOf(typeof(MIB_IPNETROW)))),
                        typeof(MIB_IPNETROW)
                        );
                    var ipAddress = new IPAddress(ents[j].dwAddr);
                    // The argument is parsed again for every row. Text that does not parse as an
                    // address never matches, so the method ends with an empty string.
                    if (IPAddress.TryParse(ipaddress, out var check)) {
                        // Compares the numeric forms of both addresses, so different spellings of
                        // the same IPv4 address still match.
                        if (ipAddress.Address == check.Address) {
                            // Placeholders 1 to 6 pick the six physical-address bytes as
                            // upper-case hex, for example "00:1A:2B:3C:4D:5E". Returning from
                            // inside the try still runs the finally block, so the buffer is freed.
                            return string.Format("{1:X2}:{2:X2}:{3:X2}:{4:X2}:{5:X2}:{6:X2}",
                                        ipAddress.ToString(),
                                        ents[j].bPhysAddr[0],
                                        ents[j].bPhysAddr[1],
                                        ents[j].bPhysAddr[2],
                                        ents[j].bPhysAddr[3],
                                        ents[j].bPhysAddr[4],
                                        ents[j].bPhysAddr[5]);
                        }
                    }
                }
            } finally {
                // Release the memory.
                Marshal.FreeCoTaskMem(addr);
            }

            // Reached when no row matches the requested address.
            return "";
        }

        /// <summary>
        /// Get DNS Addresses.
        /// </summary>
        public static void DisplayDnsConfiguration()
        {
            // Every call adds another subscription of Test, so after n calls each availability
            // change prints n times.
            var x = new NetworkAvailabilityChangedEventHandler(Test);
            NetworkChange.NetworkAvailabilityChanged += x;
            NetworkInterface[] adapters = NetworkInterface.GetAllNetworkInterfaces();

            // Prints a description, DNS suffix, DNS flags and operational status for each network
            // interface.
            foreach (NetworkInterface n in adapters) {
                IPInterfaceProperties ipProps = n.GetIPProperties();
                Console.WriteLine(n.Description);
                Console.WriteLine("  DNS suffix .............................. : {0}", ipProps.DnsSuffix);
                Console.WriteLine("  DNS enabled ............................. : {0}", ipProps.IsDnsEnabled);
                Console.WriteLine("  Dynamically configured DNS .............. : {0}", ipProps.IsDynamicDnsEnabled);
                Console.WriteLine("  Operational status ...................... : {0}", n.OperationalStatus);
            }
            Console.WriteLine();
        }

        /// <summary>
        /// Hook-style callback that returns zero and leaves handled as it was, so it handles no
        /// message itself.
        /// </summary>
        private static IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            return IntPtr.Zero;
        }

        /// <summary>
        /// Restores the page saved by LoadSettings by checking its button and raising Click on it,
        /// which runs that button's show_* handler as if the user had clicked. If no RadioButton
        /// has that name, it falls back to the signal-flow page.
        /// </summary>
        private void Main_Loaded(object sender, RoutedEventArgs e)
        {
            bool force = true;

            System.Windows.Controls.RadioButton item = this.FindName(this.dspdialog) as System.Windows.Controls.RadioButton;
            if (null != item) {
                item.IsChecked = true;
                item.RaiseEvent(new System.Windows.RoutedEventArgs(System.Windows.Controls.Primitives.ButtonBase.ClickEvent));
                force = false;
            }

            if (force) {
                this.inputbtn.IsChecked = true;
                signalflowwindow.Visibility = Visibility.Visible;
                this.dialog = signalflowwindow;
            }

            // Convert.ToInt32 turns a null string into 0, so with no saved settings the first tab
            // is selected. Non-numeric saved text throws here.
            this.tabcontrol.SelectedIndex = Convert.ToInt32(this.devicedialog);

            // The pages set up their contents once, now that each one has the shared device and
            // plot objects.
            this.mastereqwindow.Init();
            this.graphiceqwindow.Init();
            this.linearrayeqwindow.Init();
            this.channeleqwindow.Init();
            this.xoverwindow.Init();

            // One immediate tick so the configuration page shows data before the first timer call.
            this.configurationwindow.OnTimer(0, 0);

            // Resolves each named device function into a numeric id. The steps are: copy the name
            // into the native lParam buffer, send a FUNCTION request, then read the id from
            // mr.idc. The request, type, idc and keyword fields are set only here, and the later
            // calls reuse them, with idc overwritten by each reply.
            string s;
            for (int channel = 0; channel < 6; channel++) {
                globaldevicedata.mr.request = REQUESTTYPE.FUNCTION;
                globaldevicedata.mr.type = MDATATYPE.TYPE_INT;
                globaldevicedata.mr.idc = 0;
                globaldevicedata.mr.pszKeyword = null;
                // The name carries its own zero terminator, and the copy length counts it; for
                // example "Ch1.Amplifier\0" is 14 characters.
                s = "Ch" + (channel + 1).ToString() + ".Amplifier" + "\0";
                System.Runtime.InteropServices.Marshal.Copy(DEVICE.enc.GetBytes(s), 0, globaldevicedata.mr.lParam, s.Length);
                _ = DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
                // Each per-channel id lands in the slot for that zero-based channel, while the
                // names use one-based numbering (channel 0 is "Ch1").
                globaldevicedata.amplifierid[channel] = globaldevicedata.mr.idc;

                s = "Ch" + (channel + 1).ToString() + ".Limiter.Gainreduction" + "\0";
                System.Runtime.InteropServices.Marshal.Copy(DEVICE.enc.GetBytes(s), 0, globaldevicedata.mr.lParam, s.Length);
                _ = DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
                globaldevicedata.limitergainreductionid[channel] = globaldevicedata.mr.idc;

                s = "ch" + (channel + 1).ToString() + ".thermolimiter" + "\0";
                System.Runtime.InteropServices.Marshal.Copy(DEVICE.enc.GetBytes(s), 0, globaldevicedata.mr.lParam, s.Length);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
                globaldevicedata.templimitergainreductionid[channel] = globaldevicedata.mr.idc;

                s = "Ch" + (channel + 1).ToString() + ".Amplifier.Gain" + "\0";
                System.Runtime.InteropServices.Marshal.Copy(DEVICE.enc.GetBytes(s), 0, globaldevicedata.mr.lParam, s.Length);
                _ = DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
                globaldevicedata.amplifiergainID[channel] = globaldevicedata.mr.idc;

                s = "Ch" + (channel + 1).ToString() + ".Channel.Fir.Header" + "\0";
                System.Runtime.InteropServices.Marshal.Copy(DEVICE.enc.GetBytes(s), 0, globaldevicedata.mr.lParam, s.Length);
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
                globaldevicedata.firID[channel] = globaldevicedata.mr.idc;
            }
            // Device-wide ids, resolved once after the per-channel loop. editid is the one used by
            // the edit/compare toggle in OnTimer and compare_Click.
            s = "edit" + "\0";
            System.Runtime.InteropServices.Marshal.Copy(DEVICE.enc.GetBytes(s), 0, globaldevicedata.mr.lParam, s.Length);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
            globaldevicedata.editid = globaldevicedata.mr.idc;

            s = "dcms.id" + "\0";
            System.Runtime.InteropServices.Marshal.Copy(DEVICE.enc.GetBytes(s), 0, globaldevicedata.mr.lParam, s.Length);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
            globaldevicedata.dcmsidID = globaldevicedata.mr.idc;

            s = "dcms.mask" + "\0";
            System.Runtime.InteropServices.Marshal.Copy(DEVICE.enc.GetBytes(s), 0, globaldevicedata.mr.lParam, s.Length);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
            globaldevicedata.dcmsmaskID = globaldevicedata.mr.idc;

            s = "dcms.mode" + "\0";
            System.Runtime.InteropServices.Marshal.Copy(DEVICE.enc.GetBytes(s), 0, globaldevicedata.mr.lParam, s.Length);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
            globaldevicedata.dcmsmodeID = globaldevicedata.mr.idc;

            s = "AirTemperature" + "\0";
            System.Runtime.InteropServices.Marshal.Copy(DEVICE.enc.GetBytes(s), 0, globaldevicedata.mr.lParam, s.Length);
            DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr);
            globaldevicedata.delaytempID = globaldevicedata.mr.idc;
        }

        /// <summary>
        /// Called repeatedly by its owner. At most once every 500 ms it ticks the visible status
        /// page, then either ticks the signal-flow page or polls every DSP stage and rebuilds the
        /// changed curves. The limiter meter and the edit/compare state are refreshed on every
        /// call. It always returns 0.
        /// </summary>
        public int OnTimer(int wParam, int lParam)
        {
            var hdev = globaldevicedata.hdev;

            // Masking keeps the values non-negative, so the difference still works across a
            // TickCount wrap. For example, a last value of 2147483500 and a new tc of 100 give 248
            // ms elapsed, not a negative number.
            int tc = Environment.TickCount & Int32.MaxValue;
            if (((tc - iInterval_500ms) & Int32.MaxValue) > 500) {
                iInterval_500ms = tc;


                // Only the first visible page in this order gets the tick.
                if (this.configurationwindow.IsVisible) {
                    this.configurationwindow.OnTimer(wParam, lParam);
                } else if (this.supervisionwindow.IsVisible) {
                    this.supervisionwindow.OnTimer(wParam, lParam);
                } else if (this.frontpanelaccesswindow.IsVisible) {
                    this.frontpanelaccesswindow.OnTimer(wParam, lParam);
                }

                // While the signal-flow page is shown it takes the tick on its own, and no polling
                // is done. The flag it sets forces a full rebuild on the first tick after it is
                // hidden.
                if (this.signalflowwindow.IsVisible) {
                    this.signalflowwindow.OnTimer(wParam, lParam);
                    signalflow_window_was_open = true;
                } else {
                    bool anychange = false;
                    // channelchange marks the six outputs whose curves need rebuilding. anychange
                    // is set by the two-channel master stages, and once set it makes every output
                    // rebuild.
                    bool[] channelchange = new bool[6];

                    for (int channel = 0; channel < 6; channel++) {
                        // The buffer is loaded with the current speaker string, then its Length is
                        // set to 256, which pads it with '\0' so the read has room for its reply.
                        this.sb.Length = 0;
                        this.sb.Append(globaldevicedata.speaker[channel]);
                        this.sb.Length = 256;

                        // A result of 1 is what this code treats as new data throughout OnTimer;
                        // on any other result the cached values are kept.
                        if (DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, PARAMETER.SPEAKER, channel, 0, sb) == 1) {
                            globaldevicedata.speaker[channel] = sb.ToString();
                            // The speaker string is "name,count". For example "model,0" gives a
                            // count of 0, which is then raised to 1. An empty name clears that
                            // channel's speaker curve, and a non-empty one loads the speaker file.
                            string[] s = globaldevicedata.speaker[channel].Split(',');
                            if (s.Length == 2) {
                                globaldevicedata.nrofspk[channel] = Convert.ToInt32(s[1]);
                                if (globaldevicedata.nrofspk[channel] < 1) {
                                    globaldevicedata.nrofspk[channel] = 1;
                                }
                                if (s[0].Equals("")) {
                                    this.bodeplot.ClearSpeaker(channel);
                                    globaldevicedata.model[channel] = "No Speaker";
                                } else {
                                    this.bodeplot.LoadSpeakerFile(channel, s[0]);
                                }
                                channelchange[channel] = true;
                            }
                            // Set on every successful read, even when the text lacks two fields.
                            // It keeps the stage polling below from being skipped.
                            this.speakerwindow.speakerchanged = true;
                        }
                        // anychange is still false at this point, so only the channel's own
                        // speaker change triggers the rebuild.
                        if (anychange || channelchange[channel]) {
                            this.bodeplot.CalculateFilter0(DATATYPE.SPEAKER, channel);
                        }
                    }
                    // The speaker reads above always run. The stage reads below are skipped only
                    // when the caller's fingerprint (lParam) equals the last one, the signal-flow
                    // view was not open last time, and no speaker change is pending; the visible page
                    // still gets its tick.
                    if ((globaldevicedata.fingerprint == lParam) && !signalflow_window_was_open && !this.speakerwindow.speakerchanged) {
                        goto pagetick;
                    }
                    // Remembered so the next call can compare against it and skip the stage reads.
                    globaldevicedata.fingerprint = lParam;

                    // Mastereq
                    for (int ch = 0; ch < 2; ch++) {
                        // Two master channels with ten bands each. A changed band is converted to
                        // filter values at the plot's sample rate and its curve recomputed, and
                        // then the channel total is recomputed once.
                        bool anych = false;
                        for (int eq = 0; eq < 10; eq++) {
                            if ((DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, DATATYPE.MASTEREQ, ch, eq, ref globaldevicedata.mastereqarray[ch, eq].eq) == 1) || signalflow_window_was_open) {
                                globaldevicedata.mastereqarray[ch, eq].Parameter(this.bodeplot.GetSampleRate(), ref globaldevicedata.mastereqarray[ch, eq].eq);
                                this.bodeplot.CalculateFilter(DATATYPE.MASTEREQ, ch, eq);
                                anych = true;
                            }
                        }
                        if (anych) {
                            // A master change affects every output, so the per-output stages below
                            // all rebuild their totals.
                            anychange = true;
                            this.bodeplot.CalculateFilter0(DATATYPE.MASTEREQ, ch);
                        }
                    }

                    // GraphicEQ
                    for (int ch = 0; ch < 2; ch++) {
                        // The graphic EQ is read as one block per channel and expanded into 31
                        // bands that share the channel's quality and filter type. Each band takes
                        // its gain from v[i] and its bypass from bit i of the bypass mask; for
                        // example, bit 3 set bypasses band 3.
                        bool anych = false;
                        if ((DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, DATATYPE.GRAPHICEQ, ch, 0, ref globaldevicedata.graphiceq[ch]) == 1) || signalflow_window_was_open) {
                            var type = (uint)GraphicEQWindow.GetFilterType(globaldevicedata.graphiceq[ch].filter);
                            for (int i = 0; i < 31; i++) {
                                globaldevicedata.graphicseqarray[ch, i].eq.quality = globaldevicedata.graphiceq[ch].quality;
                                globaldevicedata.graphicseqarray[ch, i].eq.gain = globaldevicedata.graphiceq[ch].v[i];

                                globaldevicedata.graphicseqarray[ch, i].eq.type = (DSP.FILTERTYPES)type;

                                globaldevicedata.graphicseqarray[ch, i].eq.bypass = (BIT.getonebit(ref globaldevicedata.graphiceq[ch].bypass, i));
                                globaldevicedata.graphicseqarray[ch, i].Parameter(this.bodeplot.GetSampleRate());

                                this.bodeplot.CalculateFilter(DATATYPE.GRAPHICEQ, ch, i);
                                anych = true;
                            }
                        }
                        if (anych) {
                            anychange = true;
                            this.bodeplot.CalculateFilter0(DATATYPE.GRAPHICEQ, ch);
                        }
                    }

                    // Master Delay
                    for (int i = 0; i < 2; i++) {
                        // Master delay draws no curve of its own, but any change marks all outputs
                        // for rebuilding.
                        if ((DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, DATATYPE.MASTERDELAY, i, 0, ref globaldevicedata.masterdelay[i]) == 1) || signalflow_window_was_open) {
                            anychange = true;
                        }
                    }

                    // Routing
                    for (int ch = 0; ch < 6; ch++) {
                        // A routing change marks only its own output channel.
                        if ((DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, DATATYPE.MROUTING, ch, 0, ref globaldevicedata.routing[ch]) == 1) || signalflow_window_was_open) {
                            channelchange[ch] = true;
                        }
                    }

                    // LineArrayEQ
                    for (int ch = 0; ch < 6; ch++) {
                        // Five line-array bands per output. Each output total is rebuilt if one of
                        // its bands changed, or if a master stage changed.
                        for (int eq = 0; eq < 5; eq++) {
                            if ((DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, DATATYPE.LINEARRAYEQ, ch, eq, ref globaldevicedata.linearrayeqarray[ch, eq].eq) == 1) || signalflow_window_was_open) {
                                globaldevicedata.linearrayeqarray[ch, eq].Parameter(this.bodeplot.GetSampleRate(), ref globaldevicedata.linearrayeqarray[ch, eq].eq);
                                this.bodeplot.CalculateFilter(DATATYPE.LINEARRAYEQ, ch, eq);
                                channelchange[ch] = true;
                            }
                        }
                        if (anychange || channelchange[ch]) {
                            this.bodeplot.CalculateFilter0(DATATYPE.LINEARRAYEQ, ch);
                        }
                    }

                    // ChannelEQ
                    for (int ch = 0; ch < 6; ch++) {
                        // Six channel-EQ bands per output, handled the same way as the line-array
                        // bands.
                        for (int eq = 0; eq < 6; eq++) {
                            if ((DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, DATATYPE.CHANNELEQ, ch, eq, ref globaldevicedata.channeleqarray[ch, eq].eq) == 1) || signalflow_window_was_open) {
                                globaldevicedata.channeleqarray[ch, eq].Parameter(this.bodeplot.GetSampleRate(), ref globaldevicedata.channeleqarray[ch, eq].eq);
                                this.bodeplot.CalculateFilter(DATATYPE.CHANNELEQ, ch, eq);
                                channelchange[ch] = true;
                            }
                        }
                        if (anychange || channelchange[ch]) {
                            this.bodeplot.CalculateFilter0(DATATYPE.CHANNELEQ, ch);
                        }
                    }

                    // Array Delay
                    for (int ch = 0; ch < 6; ch++) {
                        // Delay stages draw no curve here; a change only marks the output for the
                        // final rebuild.
                        if ((DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, DATATYPE.LINEARRAYDELAY, ch, 0, ref globaldevicedata.linearraydelay[ch]) == 1) || signalflow_window_was_open) {
                            channelchange[ch] = true;
                        }
                    }

                    // Channel Delay
                    for (int ch = 0; ch < 6; ch++) {
                        if ((DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, DATATYPE.CHANNELDELAY, ch, 0, ref globaldevicedata.channeldelay[ch]) == 1) || signalflow_window_was_open) {
                            channelchange[ch] = true;
                        }
                    }

                    // XOver
                    for (int ch = 0; ch < 6; ch++) {
                        // A crossover holds two curves, index 0 and index 1, and both are
                        // recomputed from the one xoverex read.
                        if ((DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, DATATYPE.MXOVER, ch, 0, ref globaldevicedata.xoverarray[ch].xoverex) == 1) || signalflow_window_was_open) {
                            globaldevicedata.xoverarray[ch].Parameter(this.bodeplot.GetSampleRate(), ref globaldevicedata.xoverarray[ch].xoverex);
                            this.bodeplot.CalculateFilter(DATATYPE.MXOVER, ch, 0);
                            this.bodeplot.CalculateFilter(DATATYPE.MXOVER, ch, 1);
                            channelchange[ch] = true;
                        }
                        if (anychange || channelchange[ch]) {
                            this.bodeplot.CalculateFilter0(DATATYPE.MXOVER, ch);
                        }
                    }

                    // FIR-based FIRBYPASS / FIRHEADER
                    for (int ch = 0; ch < 6; ch++) {
                        // A change in either the FIR bypass or the FIR header recomputes the FIR
                        // response across the plot's width in pixels. A nonzero bypass value is
                        // passed as true.
                        bool x = false;
                        if ((DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, PARAMETER.FIRBYPASS, ch, 0, ref globaldevicedata.firbypass[ch]) == 1) || signalflow_window_was_open) {
                            x = true;
                        }
                        if ((DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, DATATYPE.FIRHEADER, ch, 0, ref globaldevicedata.firparameter[ch].firheader) == 1) || signalflow_window_was_open) {
                            x = true;
                        }
                        if (x) {
                            this.bodeplot.CalculateFirFilter((int)bodeplot.bodeplot.Width, ch, ((int)globaldevicedata.firbypass[ch] != 0));
                            channelchange[ch] = true;
                        }
                        if (anychange || channelchange[ch]) {
                            this.bodeplot.CalculateFilter0(DATATYPE.FIRHEADER, ch);
                        }
                    }

                    // MUTE
                    for (int ch = 0; ch < 6; ch++) {
                        // Mute and trim changes only mark the output for the final rebuild; trim
                        // is read straight into that channel's crossover data.
                        if ((DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, PARAMETER.MUTE, ch, 0, ref globaldevicedata.mute[ch]) == 1) || signalflow_window_was_open) {
                            channelchange[ch] = true;
                        }
                    }

                    for (int ch = 0; ch < 6; ch++) {
                        if ((DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.READ, PARAMETER.TRIM, ch, 0, ref globaldevicedata.xoverarray[ch].xoverex.trim) == 1) || signalflow_window_was_open) {
                            channelchange[ch] = true;
                        }
                    }

                    // Last step for each marked output: recompute its combined response and redraw
                    // its polyline. Unmarked outputs keep their current drawing.
                    for (int ch = 0; ch < 6; ch++) {
                        if (anychange || channelchange[ch]) {
                            this.bodeplot.CalculateFilter00(DATATYPE.LINEARRAYEQ, ch);
                            this.bodeplot.UpdatePolyLine0(ch);
                        }
                    }


                    // Reached both after a full poll and through the goto when the reads are
                    // skipped. Only the first visible page in this order gets the tick.
                    pagetick:
                    if (this.dynamicswindow.IsVisible) {
                        this.dynamicswindow.OnTimer(wParam, lParam);
                    } else if (this.xoverwindow.IsVisible) {
                        this.xoverwindow.OnTimer(wParam, lParam);
                    } else if (this.firwindow.IsVisible) {
                        this.firwindow.OnTimer(wParam, lParam);
                    } else if (this.speakerwindow.IsVisible) {
                        this.speakerwindow.OnTimer(wParam, lParam);
                    } else if (this.mastereqwindow.IsVisible) {
                        this.mastereqwindow.OnTimer(wParam, lParam);
                    } else if (this.masterdelaywindow.IsVisible) {
                        this.masterdelaywindow.OnTimer(wParam, lParam);
                    } else if (this.graphiceqwindow.IsVisible) {
                        this.graphiceqwindow.OnTimer(wParam, lParam);
                    } else if (this.linearrayeqwindow.IsVisible) {
                        this.linearrayeqwindow.OnTimer(wParam, lParam);
                    } else if (this.channeleqwindow.IsVisible) {
                        this.channeleqwindow.OnTimer(wParam, lParam);
                    } else if (this.channeldelaywindow.IsVisible) {
                        this.channeldelaywindow.OnTimer(wParam, lParam);
                    } else if (this.linearraydelaywindow.IsVisible) {
                        this.linearraydelaywindow.OnTimer(wParam, lParam);
                    }

                    // Cleared after the first full pass so that later ticks go back to real change
                    // detection.
                    if (signalflow_window_was_open) {
                        signalflow_window_was_open = false;
                    }
                }
            }

            // Outside the 500 ms gate, so the limiter gain-reduction display refreshes on every
            // call while the dynamics page is shown.
            if (this.dynamicswindow.IsVisible) {
                this.dynamicswindow.OnLimiterGainReduction(wParam, lParam);
            }

            // Reads the edit/compare state through the editid function. The current checkbox state
            // is written into the buffer first, and on success the device's value replaces it.
            globaldevicedata.mr.idc = globaldevicedata.editid;
            globaldevicedata.mr.request = REQUESTTYPE.READ;
            globaldevicedata.mr.type = MDATATYPE.TYPE_INT;
            int val = Convert.ToInt32(this.compare.IsChecked);
            System.Runtime.InteropServices.Marshal.WriteInt32(globaldevicedata.mr.lParam, val);
            if (DeviceInterface.DeviceMessage(hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr) == 1) {
                val = System.Runtime.InteropServices.Marshal.ReadInt32(globaldevicedata.mr.lParam);
                // enable_events is false only while IsChecked is set from the device value.
                enable_events = false;
                this.compare.IsChecked = (val != 0);
                enable_events = true;
                // The label shows "EDIT" when the device reports a nonzero state and "COMPARE"
                // otherwise.
                this.compare.Content = (val != 0) ? "EDIT" : "COMPARE";
            }

            return 0;
        }

        /// <summary>
        /// Records the sender's Name so Main_Closed can save it, swaps in the signal-flow page, and
        /// hides both the plot and the filter bank.
        /// </summary>
        private void show_signalflow(object sender, RoutedEventArgs e)
        {
            Control c = sender as Control;
            dspdialog = c.Name;

            if (null != dialog) {
                dialog.Visibility = Visibility.Collapsed;
            }

            dialog = signalflowwindow;
            signalflowwindow.Visibility = System.Windows.Visibility.Visible;
            this.bodeplot.Visibility = this.eqfilterbank.Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Shows the master EQ page for input c and sends bode plot notifications to it. c indexes
        /// the page's inp buttons, so it must be within that array. The plot's visibility is not
        /// changed here.
        /// </summary>
        public void ShowMasterEQDialog(int c)
        {
            if (null != dialog) {
                dialog.Visibility = Visibility.Collapsed;
            }

            dialog = mastereqwindow;
            this.mastereqwindow.Channel = c;
            this.mastereqwindow.inp[c].IsChecked = true;

            mastereqwindow.Visibility = System.Windows.Visibility.Visible;
            this.bodeplot.BodeplotNotify = new Bodeplot.BodeplotNotifier(mastereqwindow.BodeplotNotify);
        }

        /// <summary>
        /// Reopens the master EQ page on the channel it last showed, after recording which button
        /// was used.
        /// </summary>
        private void show_mastereq(object sender, RoutedEventArgs e)
        {
            Control c = sender as Control;
            this.dspdialog = c.Name;
            this.ShowMasterEQDialog(this.mastereqwindow.Channel);
        }

        /// <summary>
        /// Same steps as ShowMasterEQDialog, but for the channel EQ page and its outp buttons.
        /// </summary>
        public void ShowSpeakerEQDialog(int c)
        {
            if (null != dialog) {
                dialog.Visibility = Visibility.Collapsed;
            }

            dialog = channeleqwindow;

            this.channeleqwindow.Channel = c;
            this.channeleqwindow.outp[c].IsChecked = true;

            channeleqwindow.Visibility = System.Windows.Visibility.Visible;
            this.bodeplot.BodeplotNotify = new Bodeplot.BodeplotNotifier(channeleqwindow.BodeplotNotify);
        }

        private void show_channeleq(object sender, RoutedEventArgs e)
        {
            Control c = sender as Control;
            this.dspdialog = c.Name;
            this.ShowSpeakerEQDialog(this.channeleqwindow.Channel);
        }

        /// <summary>
        /// Here the page is made visible before its channel is set, the reverse of the channel EQ
        /// page.
        /// </summary>
        public void ShowArrayEQDialog(int c)
        {
            if (null != dialog) {
                dialog.Visibility = Visibility.Collapsed;
            }

            dialog = linearrayeqwindow;

            linearrayeqwindow.Visibility = System.Windows.Visibility.Visible;
            this.linearrayeqwindow.Channel = c;
            this.linearrayeqwindow.outp[c].IsChecked = true;
            this.bodeplot.BodeplotNotify = new Bodeplot.BodeplotNotifier(linearrayeqwindow.BodeplotNotify);
        }

        private void show_arrayeq(object sender, RoutedEventArgs e)
        {
            Control c = sender as Control;
            this.dspdialog = c.Name;
            this.ShowArrayEQDialog(this.linearrayeqwindow.Channel);
        }

        /// <summary>
        /// The delay pages take no plot notifications, and they hide both the plot and the filter
        /// bank.
        /// </summary>
        public void ShowArrayDelayDialog()
        {
            if (null != dialog) {
                dialog.Visibility = Visibility.Collapsed;
            }

            dialog = linearraydelaywindow;
            linearraydelaywindow.Visibility = System.Windows.Visibility.Visible;
            this.bodeplot.Visibility = this.eqfilterbank.Visibility = Visibility.Collapsed;
        }

        private void show_arraydelay(object sender, RoutedEventArgs e)
        {
            Control c = sender as Control;
            this.dspdialog = c.Name;
            this.ShowArrayDelayDialog();
        }

        /// <summary>
        /// The only Show* method here that makes the bode plot visible; it hides the filter bank.
        /// </summary>
        public void ShowGraphicEQDialog(int c)
        {
            if (null != dialog) {
                dialog.Visibility = Visibility.Collapsed;
            }

            dialog = graphiceqwindow;

            this.graphiceqwindow.Channel = c;
            this.graphiceqwindow.inp[c].IsChecked = true;

            graphiceqwindow.Visibility = System.Windows.Visibility.Visible;
            bodeplot.Visibility = System.Windows.Visibility.Visible;
            eqfilterbank.Visibility = System.Windows.Visibility.Collapsed;
            this.bodeplot.BodeplotNotify = new Bodeplot.BodeplotNotifier(graphiceqwindow.BodeplotNotify);
        }

        private void show_graphiceq(object sender, RoutedEventArgs e)
        {
            Control c = sender as Control;
            dspdialog = c.Name;

            this.ShowGraphicEQDialog(graphiceqwindow.Channel);
        }

        /// <summary>
        /// Same steps as ShowArrayDelayDialog, for the master delay page.
        /// </summary>
        public void ShowMasterDelayDialog()
        {
            if (null != dialog) {
                dialog.Visibility = Visibility.Collapsed;
            }

            dialog = masterdelaywindow;
            masterdelaywindow.Visibility = System.Windows.Visibility.Visible;
            this.bodeplot.Visibility = this.eqfilterbank.Visibility = Visibility.Collapsed;
        }

        private void show_masterdelay(object sender, RoutedEventArgs e)
        {
            Control c = sender as Control;
            this.dspdialog = c.Name;

            this.ShowMasterDelayDialog();
        }

        /// <summary>
        /// Same steps again, for the per-channel delay page.
        /// </summary>
        public void ShowSpeakerDelayDialog()
        {
            if (null != dialog) {
                dialog.Visibility = Visibility.Collapsed;
            }

            dialog = channeldelaywindow;
            channeldelaywindow.Visibility = System.Windows.Visibility.Visible;
            this.bodeplot.Visibility = this.eqfilterbank.Visibility = Visibility.Collapsed;
        }

        private void show_channeldelay(object sender, RoutedEventArgs e)
        {
            Control c = sender as Control;
            this.dspdialog = c.Name;

            this.ShowSpeakerDelayDialog();
        }

        /// <summary>
        /// The output button is checked before Channel is set, the reverse of the EQ pages; the
        /// plot's visibility is left as it was.
        /// </summary>
        public void ShowXOverDialog(int c)
        {
            if (null != dialog) {
                dialog.Visibility = Visibility.Collapsed;
            }

            dialog = xoverwindow;
            xoverwindow.Visibility = System.Windows.Visibility.Visible;
            eqfilterbank.Visibility = System.Windows.Visibility.Collapsed;
            bodeplot.BodeplotNotify = new Bodeplot.BodeplotNotifier(xoverwindow.BodeplotNotify);

            this.xoverwindow.outp[c].IsChecked = true;
            this.xoverwindow.Channel = c;
        }

        private void show_xover(object sender, RoutedEventArgs e)
        {
            Control c = sender as Control;
            this.dspdialog = c.Name;

            this.ShowXOverDialog(this.xoverwindow.Channel);
        }

        /// <summary>
        /// Hides the plot and the filter bank; the dynamics page takes no plot notifications.
        /// </summary>
        public void ShowDynamicsDialog(int c)
        {
            if (null != dialog) {
                dialog.Visibility = Visibility.Collapsed;
            }

            dialog = dynamicswindow;
            dynamicswindow.Visibility = System.Windows.Visibility.Visible;
            eqfilterbank.Visibility = System.Windows.Visibility.Collapsed;
            this.bodeplot.Visibility = this.eqfilterbank.Visibility = Visibility.Collapsed;

            this.dynamicswindow.outp[c].IsChecked = true;
            this.dynamicswindow.Channel = c;
        }

        private void show_dynamics(object sender, RoutedEventArgs e)
        {
            Control c = sender as Control;
            this.dspdialog = c.Name;

            this.ShowDynamicsDialog(this.dynamicswindow.Channel);
        }

        /// <summary>
        /// The FIR page takes plot notifications and hides the filter bank, while the plot stays as
        /// it was.
        /// </summary>
        public void ShowFIRDialog(int c)
        {
            if (null != dialog) {
                dialog.Visibility = Visibility.Collapsed;
            }

            dialog = firwindow;
            firwindow.Visibility = System.Windows.Visibility.Visible;
            eqfilterbank.Visibility = System.Windows.Visibility.Collapsed;

            this.bodeplot.BodeplotNotify = new Bodeplot.BodeplotNotifier(firwindow.BodeplotNotify);

            this.firwindow.outp[c].IsChecked = true;
            this.firwindow.Channel = c;
        }

        private void show_fir(object sender, RoutedEventArgs e)
        {
            Control c = sender as Control;
            this.dspdialog = c.Name;

            this.ShowFIRDialog(this.firwindow.Channel);
        }

        /// <summary>
        /// Ends the device session once; hdev is zeroed so the DONE message is not sent twice. It
        /// then saves the settings in the keyword=value format LoadSettings reads, for example
        /// "hostrect=20,20,842x718". Write errors are ignored.
        /// </summary>
        private void Main_Closed(object sender, EventArgs e)
        {
            if (globaldevicedata.hdev != 0) {
                DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.DONE, DATATYPE.MASTEREQ, 0, 0, 0);
                globaldevicedata.hdev = 0;
            }

            string fullfilename = System.IO.Path.GetDirectoryName(System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName);

            fullfilename = fullfilename + "\\\\Temp\\\\" + this.globaldevicedata.objectname + ".ds";
            try {
                System.IO.StreamWriter file = new StreamWriter(fullfilename);

                // Saves the selected tab index; Main_Loaded reads it back through devicedialog.
                file.WriteLine("maindialog=" + this.tabcontrol.SelectedIndex.ToString());
                file.WriteLine("dspdialog=" + this.dspdialog);
                // Left and Top are window coordinates, and the size is the actual rendered size,
                // all truncated to int.
                file.WriteLine("hostrect=" + ((int)this.Left).ToString() + "," + ((int)this.Top).ToString() + "," +
                    ((int)this.ActualWidth).ToString() + "x" + ((int)this.ActualHeight).ToString());
                file.Close();
            } catch {
            }
        }

        /// <summary>
        /// False only while OnTimer or compare_Click set the compare checkbox from the device
        /// value.
        /// </summary>
        bool enable_events;

        /// <summary>
        /// Writes the new checkbox state to the device through editid, then applies the value the
        /// device returns, so the checkbox and label show the device's state rather than the click.
        /// </summary>
        private void compare_Click(object sender, RoutedEventArgs e)
        {
            globaldevicedata.mr.request = REQUESTTYPE.WRITE;
            globaldevicedata.mr.type = MDATATYPE.TYPE_INT;
            globaldevicedata.mr.idc = globaldevicedata.editid;

            int val = Convert.ToInt32(this.compare.IsChecked);
            System.Runtime.InteropServices.Marshal.WriteInt32(globaldevicedata.mr.lParam, val);
            if (DeviceInterface.DeviceMessage(globaldevicedata.hdev, REQUESTTYPE.FUNCTION, DATATYPE.MASTEREQ, 0, 0, ref globaldevicedata.mr) == 1) {
                val = System.Runtime.InteropServices.Marshal.ReadInt32(globaldevicedata.mr.lParam);
                enable_events = false;
                this.compare.IsChecked = (val != 0);
                enable_events = true;
                this.compare.Content = (val != 0) ? "EDIT" : "COMPARE";
            }
        }

        /// <summary>
        /// Replaces the transform groups from SetupScaling with a fixed half-size scale on the tab
        /// control and the plot.
        /// </summary>
        private void ZoomButton_Click(object sender, RoutedEventArgs e)
        {
            tabcontrol.RenderTransform = new ScaleTransform(0.5, 0.5);
            bodeplot.RenderTransform = new ScaleTransform(0.5, 0.5);
        }

        /// <summary>
        /// Sets a 20-degree skew on both axes around the point (50, 50) for the tab control and the
        /// plot.
        /// </summary>
        private void SkewButton_Click(object sender, RoutedEventArgs e)
        {
            tabcontrol.RenderTransform = new SkewTransform(20, 20, 50, 50);
            bodeplot.RenderTransform = new SkewTransform(20, 20, 50, 50);
        }

        /// <summary>
        /// Number of the next site-of-origin theme file to load; it goes back to 0 when a load
        /// fails.
        /// </summary>
        private int themenr = 0;

        /// <summary>
        /// Finds the merged dictionary whose Source text equals currenttheme, removes it and loads
        /// Theme{n}.xaml from the Controls.NET/Themes folder beside the application; the first
        /// click loads Theme0 and labels the button "Theme 0". If the load throws, the packaged
        /// default theme is added instead and the counter restarts. Nothing changes if no
        /// dictionary matches.
        /// </summary>
        private void ThemeButton_Click(object sender, RoutedEventArgs e)
        {
            Application current = Application.Current;
            Assembly entry = Assembly.GetEntryAssembly();
            Assembly caller = Assembly.GetCallingAssembly();
            Assembly assembly = Assembly.GetExecutingAssembly();
            Type[] types = assembly.GetTypes();
            Type type = assembly.GetType("DSPControllerUI.Main");

            for (int i = 0; i < this.Resources.MergedDictionaries.Count; i++) {
                var s = this.Resources.MergedDictionaries[i].Source.ToString();
                if (this.Resources.MergedDictionaries[i].Source.ToString().CompareTo(this.currenttheme) == 0) {
                    // currenttheme is updated before the load, so the next click looks for this
                    // new URI.
                    currenttheme = "pack://siteoforigin:,,,/Controls.NET/Themes/Theme" + themenr.ToString() + ".xaml";
                    try {
                        this.Resources.MergedDictionaries.RemoveAt(i);
                        ResourceDictionary rd = new ResourceDictionary();

                        // Setting Source loads the dictionary at once, so a missing theme file
                        // throws here, after the old dictionary has already been removed.
                        rd.Source = new Uri(this.currenttheme, UriKind.Absolute);
                        this.Resources.MergedDictionaries.Add(rd);
                        themebutton.Content = "Theme " + themenr.ToString();
                        themenr++;

                    } catch (Exception) {
                        themebutton.Content = "Themechange";

                        // The fallback uses the packaged default theme, so the window is not left
                        // without a theme dictionary.
                        currenttheme = "pack://application:,,,/DSPControllerUI;component/XAMLs/Theme.xaml";
                        themenr = 0;
                        ResourceDictionary rd = new ResourceDictionary();

                        rd.Source = new Uri(this.currenttheme, UriKind.Absolute);
                        this.Resources.MergedDictionaries.Add(rd);
                        break;
                    }
                    // Stops after the first matching dictionary, so only one theme is replaced per
                    // click.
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
        /// Runs its setup only once, while st is null. It gets the screen DPI, builds the shared
        /// scale and translate transforms, attaches them, and stores the design size of maingrid in
        /// device pixels.
        /// </summary>
        public void SetupScaling()
        {
            if (this.st == null) {
                int dpix = 96;
                int dpiy = 96;

                if (System.Windows.Application.Current != null) {
                    var mw = System.Windows.Application.Current.MainWindow;
                    // TransformToDevice has 1.0 on the diagonal at 96 DPI, so multiplying by 96
                    // gives the DPI; for example 1.25 gives 120.
                    var presentationsource = PresentationSource.FromVisual(mw);
                    Matrix m = presentationsource.CompositionTarget.TransformToDevice;
                    dpix = (int)(96 * m.M11);
                    dpiy = (int)(96 * m.M22);
                } else {
                    // With no WPF application object, the DPI is read from the screen device
                    // context instead; the context is released right after.
                    var zerohandleref = new HandleRef(null, IntPtr.Zero);
                    var screenDC = new HandleRef(null, GetDC(zerohandleref));
                    dpix = GetDeviceCaps(screenDC, 88 /*LOGPIXELSX*/);
                    dpiy = GetDeviceCaps(screenDC, 90 /*LOGPIXELSY*/);
                    ReleaseDC(zerohandleref, screenDC);
                }


                tt = new TranslateTransform(0, 0);
                st = new ScaleTransform(1.0, 1.0);
                mtg = new TransformGroup();
                mtg.Children.Add(st);
                btg = new TransformGroup();
                btg.Children.Add(st);
                btg.Children.Add(tt);

                // The grid's design size in DIPs is converted to device pixels, truncated before
                // scaling, with integer division. For example, 842 at 120 DPI gives 842*120/96 =
                // 1052.
                rcOrg.Right = (int)this.maingrid.Width * dpix / 96;
                rcOrg.Bottom = (int)this.maingrid.Height * dpiy / 96;

                // The tab control gets scale only, and the plot gets scale followed by
                // translation.
                tabcontrol.RenderTransform = mtg;
                bodeplot.RenderTransform = btg;
            }

        }
        /// <summary>
        /// Scales the tab control and the plot so that the original grid design fills the current
        /// client area. The same st instance sits in both transform groups, so one assignment
        /// resizes both. Any exception leaves the transforms as they were.
        /// </summary>
        private void MainWindow_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // GetClientRect gives the client area in device pixels, the same units as rcOrg.
            GetClientRect(new WindowInteropHelper(this).Handle, out var rcHost);

            try {
                if (st == null) {
                    SetupScaling();
                }
                // Ratio of the current client size to the design size; for example a
                // 1578-pixel-wide client over an rcOrg.Right of 1052 gives 1.5.
                double scaleWidth = (double)(rcHost.Right) / (double)(this.rcOrg.Right);
                double scaleHeight = (double)(rcHost.Bottom) / (double)(this.rcOrg.Bottom);

                st.ScaleX = scaleWidth;
                st.ScaleY = scaleHeight;
                // Moves the plot by the amount its margin would grow under the scale; for example
                // a left margin of 100 at scale 1.5 gives tt.X = 50.
                tt.X = scaleWidth * bodeplot.Margin.Left - bodeplot.Margin.Left;
                tt.Y = scaleHeight * bodeplot.Margin.Top - bodeplot.Margin.Top;
            } catch (Exception) {
            }
        }
    }
}
