/*
 * Shows and edits a list of up to 256 MAC address slots plus a check time, all held in one
 * MGLOBALCHECK_DATA struct that is exchanged with a native library. Update copies a struct into
 * data_ and rebuilds the list, while the add, delete, clear and time handlers change data_ and
 * then send the whole struct back through fnPtrCommand with CMD.GLOBALCHECK_DATA. The
 * enable_events flag stays false while Update runs, so control events raised during a redraw send
 * nothing. The time is rounded to whole seconds, and the arrow and typed-entry handlers keep it
 * between 10 and 50 seconds. A window hook answers one window message with the device handle.
 */
using System;
using System.Windows;
using System.Windows.Media;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Windows.Interop;
using System.Windows.Input;
using SolreNor;
using System.Windows.Controls;
using System.Text;


namespace DSPControllerUI
{
    /// <summary>
    /// Interaction logic for AmplifierList.xaml
    /// </summary>
    public partial class AmplifierList : Window
    {
        public AmplifierList() 
        {
            InitializeComponent();
        }

        /// <summary>
        /// The struct goes by reference, so anything the native call writes back lands in data_;
        /// Window_IsVisibleChanged redraws from data_ straight after the call.
        /// </summary>
        [DllImport("TGXRemoteAmpsUI")]
        extern static int fnPtrCommand(Int64 h, CMD cmd, int c, int idx, ref MGLOBALCHECK_DATA data);

        /// <summary>
        /// Bounds in seconds for the arrow and typed-entry handlers; the display appends " s" to
        /// the value.
        /// </summary>
        private const float MINTIME = 10.0f;
        private const float MAXTIME = 50.0f;
        public DEVICE globaldevicedata;
        /// <summary>
        /// Cleared for the duration of Update so that handlers firing during a redraw do not push a
        /// half-built state to the device.
        /// </summary>
        private bool enable_events = true;
        /// <summary>
        /// Working copy of the whole global check state; each edit changes this copy and then sends
        /// it entire.
        /// </summary>
        MGLOBALCHECK_DATA data_;

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // The window's HwndSource is fetched once the window has loaded, and the message hook
            // is attached to it only once.
            var hwnd = (HwndSource)HwndSource.FromDependencyObject(this);

            hwnd.AddHook(WndProc);
        }

        [DllImport("OCAGateway")]
        extern static int GetDeviceNameForMacAddress(String p, StringBuilder s);

        /// <summary>
        /// Row model for the list view. FailColor is red when the slot's mask bit is set and green
        /// when it is clear, and Id is the slot index in the 256-entry array.
        /// </summary>
        public class DeviceItem
        {
            public Brush FailColor { get; set; }
            public string Mac { get; set; }
            public string Name { get; set; }
            public int Id { get; set; }
        }

        // parses the MacAddress, 6 bytes in Hexadecimal format (a-f) e.g. 01:23:04:56:ab:cd
        private static bool convertStringToMacAddress(string s, ref MACADDESS value)
        {
            // "01:23:04:56:ab:cd" splits into 6 parts and parses. A wrong part count, a non-hex
            // part such as "0g", or a value above ff makes Convert throw a SystemException
            // subtype, and the method returns false.
            string[] t = s.Split(':');
            if (t.Length == 6)
            {
                MACADDESS parsed;
                // Parsing goes into a fresh array, so a failure partway through leaves the
                // caller's value untouched.
                parsed.b = new byte[t.Length];
                for (int i = 0; i < t.Length; i++)
                {
                    try
                    {
                        parsed.b[i] = Convert.ToByte(t[i], 16);
                    }
                    catch (SystemException)
                    {
                        return false;
                    }
                }
                value = parsed;
            }
            else
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// An all-zero address marks a free slot. Update, newmacaddress and clear rely on this, and
        /// the array needs at least 6 entries.
        /// </summary>
        private static bool emptyMacAddress(ref MACADDESS value)
        {
            return value.b[0] == 0 && value.b[1] == 0 && value.b[2] == 0 && value.b[3] == 0 && value.b[4] == 0 && value.b[5] == 0;
        }

        private static void clearMacAddress(ref MACADDESS value)
        {
            value.b[0] = value.b[1] = value.b[2] = value.b[3] = value.b[4] = value.b[5] = 0;
        }

        // prints the MacAddress, 6 bytes in Hexadecimal format (a-f) e.g. 01:23:04:56:AB:CD
        private static string macAddressToString(ref MACADDESS value)
        {
            // "X02" gives two uppercase hex digits per byte, so 10 becomes "0A".
            // convertStringToMacAddress reads this form back.
            return value.b[0].ToString("X02") + ":" +
                   value.b[1].ToString("X02") + ":" +
                   value.b[2].ToString("X02") + ":" +
                   value.b[3].ToString("X02") + ":" +
                   value.b[4].ToString("X02") + ":" +
                   value.b[5].ToString("X02")
                   ;
        }

        private void Window_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Records the new visibility in the struct before sending it. When the window becomes
            // visible, the list is redrawn from whatever data_ holds after the call.
            data_.visible = (bool)e.NewValue;

            fnPtrCommand(globaldevicedata.hdev, CMD.GLOBALCHECK_DATA, 0, 0, ref data_);
            if (data_.visible) Update(ref data_);
        }
        

        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            switch (msg)
            {
                // This specific message is answered with the device handle and marked handled, so
                // default processing does not overwrite the result.
                case 32872:
                    {
                        handled = true;
                        return new IntPtr(globaldevicedata.hdev);
                    }
                default:
                    {
                        break;
                    }
            }
            return IntPtr.Zero;
        }

        /// <summary>
        /// Takes the whole struct, shows its time and rebuilds the list from scratch. It scans all
        /// 256 slots and skips empty ones, so the row Ids can have gaps, for example 0, 3, 7.
        /// </summary>
        public void Update(ref MGLOBALCHECK_DATA data)
        {
            enable_events = false;
            this.data_ = data;

            timevalue(data_.globalcheck.time);

            // One buffer with capacity 64 is reused for every row, and the native name lookup
            // writes the device name into it.
            StringBuilder s = new StringBuilder("", 64);
            listview.Items.Clear();
            for (int i = 0; i < 256; i++)
            {
                if (!emptyMacAddress(ref data_.globalcheck.mac[i]))
                {
                    string mac = macAddressToString(ref data_.globalcheck.mac[i]);
                GetDeviceNameForMacAddress(mac, s);
                    this.listview.Items.Add(new DeviceItem()
                    {
                        FailColor = new SolidColorBrush(BIT.getonebit(ref data_.globalcheck.mask, i) ? Colors.Red : Colors.Green),
                        Name = s.ToString(), Mac = mac, Id = i 
                    });
                }
            }
            enable_events = true;
        }

        private void timevalue(float fval)
        {
            // Math.Round on a double rounds half to even, so 12.6 becomes 13 and shows "13.0 s",
            // while 12.5 becomes 12.
            fval = (float)Math.Round(fval, 0);
            timevaluecontrol.Text = fval.ToString("F1", CultureInfo.InvariantCulture) + " s";
            // Stores the rounded value, so the struct that is sent matches what is displayed.
            data_.globalcheck.time = fval;
        }


        private bool GetFloatFromString(ref string s, out float fval)
        {
            //fix for non-English thousands and decimal separators
            fval = 0;
            String ss = "";
            foreach (char c in s)
            {
                if (((c >= '0') && (c <= '9')) || ((c == '.') || (c == ',') || (c == '-')))
                {
                    if (c == ',')
                    {
                        ss += '.';
                    }
                    else
                    {
                        ss += c;
                    }
                }
                else if (c == ' ')
                { }
                else
                    break;
            }

            // Only digits, '.', ',' and '-' are kept, with commas turned into dots and spaces
            // skipped; the first other character ends the scan. "13.0 s" gives "13.0", "1,5" gives
            // 1.5, and "1.234,5" becomes "1.234.5", which fails to parse.
            return float.TryParse(ss, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out fval);
        }

        private void timevalue_ValueDown(object sender, RoutedEventArgs e)
        {
            float fval;
            var s = timevaluecontrol.Text;
            if (GetFloatFromString(ref s, out fval))
            {
                // One step down, then clamped: "10.0 s" gives 9, which becomes 10.
                fval--;
                if (fval < MINTIME) fval = MINTIME;
                else if (fval > MAXTIME) fval = MAXTIME;
                timevalue(fval);
                // Sends only outside Update and only when a device handle exists.
                if (enable_events && globaldevicedata.hdev != 0) fnPtrCommand(globaldevicedata.hdev, CMD.GLOBALCHECK_DATA, 0, 0, ref data_);
            }
            else
            {
                // Text that cannot be parsed is replaced by the last stored time.
                timevalue(data_.globalcheck.time);
            }
        }

        private void timevalue_ValueUp(object sender, RoutedEventArgs e)
        {
            float fval;
            var s = timevaluecontrol.Text;
            if (GetFloatFromString(ref s, out fval))
            {
                fval++;
                if (fval < MINTIME) fval = MINTIME;
                else if (fval > MAXTIME) fval = MAXTIME;
                timevalue(fval);
                if (enable_events && globaldevicedata.hdev != 0) fnPtrCommand(globaldevicedata.hdev, CMD.GLOBALCHECK_DATA, 0, 0, ref data_);
            }
            else
            {
                timevalue(data_.globalcheck.time);
            }
        }

        private void timevalue_ValueChanged(object sender, RoutedEventArgs e)
        {
            float fval;
            var s = timevaluecontrol.Text;
            if (GetFloatFromString(ref s, out fval))
            {
                // A typed value is clamped without stepping: 75 becomes 50 and 3 becomes 10.
                if (fval < MINTIME) fval = MINTIME;
                else if (fval > MAXTIME) fval = MAXTIME;
                timevalue(fval);
                if (enable_events && globaldevicedata.hdev != 0) fnPtrCommand(globaldevicedata.hdev, CMD.GLOBALCHECK_DATA, 0, 0, ref data_);
            }
            else
            {
                timevalue(data_.globalcheck.time);
            }
        }

        private void timevalue_ValueCancelled(object sender, RoutedEventArgs e)
        {
            // Cancelling an edit restores the display from the stored time.
            timevalue(data_.globalcheck.time);
        }

        private void clear_Click(object sender, RoutedEventArgs e)
        {
            // Resets every slot to all zeros, clears every mask bit and sets the time to 0, then
            // sends the result.
            if (enable_events)
            {
                listview.Items.Clear();
                data_.globalcheck.time = 0;
                data_.visible = true;
                for (int i = 0; i < 256; i++)
                {
                    clearMacAddress(ref data_.globalcheck.mac[i]);
                    BIT.setonebit(ref data_.globalcheck.mask, i, false);
                }

                if (globaldevicedata.hdev != 0) fnPtrCommand(globaldevicedata.hdev, CMD.GLOBALCHECK_DATA, 0, 0, ref data_);
            }
        }

        private void newmacaddress(object sender, RoutedEventArgs e)
        {
            // Runs when the AddMacAddress dialog raises MacAddressParameter; other event args are
            // ignored.
            MacAddressEventArgs eventargs = e as MacAddressEventArgs;
            if (eventargs != null)
            {
                // The new address goes into the first empty slot; when all 256 slots are in use
                // the address is not added.
                var id = 0;
                while (id < 256 && !emptyMacAddress(ref data_.globalcheck.mac[id])) id++;
                // With all 256 slots in use, the address is dropped and nothing is sent.
                if (id >= 256) return;
                data_.visible = true;
                data_.globalcheck.mac[id] = eventargs.macaddress;
                // Newly added addresses get their mask bit set, so they show red in the list.
                BIT.setonebit(ref data_.globalcheck.mask, id, true);
                StringBuilder s = new StringBuilder("", 64);
                string mac = macAddressToString(ref eventargs.macaddress);
                GetDeviceNameForMacAddress(mac, s);
                this.listview.Items.Add(new DeviceItem() { 
                    FailColor = new SolidColorBrush(BIT.getonebit(ref data_.globalcheck.mask, id) ? Colors.Red : Colors.Green), 
                    Name = s.ToString(), 
                    Mac = mac, Id = id 
                });
                if (enable_events && globaldevicedata.hdev != 0) fnPtrCommand(globaldevicedata.hdev, CMD.GLOBALCHECK_DATA, 0, 0, ref data_);
            }
        }

        private void add_Click(object sender, RoutedEventArgs e)
        {
            // A modal dialog owned by the main window, placed 50 pixels right of and below the
            // mouse position, and sharing the owner's resources.
            AddMacAddress addmac = new AddMacAddress();
            addmac.Owner = globaldevicedata.mainwindow;
            addmac.ShowInTaskbar = false;

            Point mouseposition = Mouse.GetPosition(addmac.Owner);
            addmac.Left = mouseposition.X + addmac.Owner.Left + 50;
            addmac.Top = mouseposition.Y + addmac.Owner.Top + 50;
            addmac.Resources = addmac.Owner.Resources;
            addmac.MacAddressParameter += newmacaddress;
            addmac.ShowDialog();
        }

        private void del_Click(object sender, RoutedEventArgs e)
        {
            // The selected rows are removed first. The slots are then rebuilt from the remaining
            // rows in list order, so they are compacted: rows in slots 0, 2 and 5 with slot 2
            // deleted end up in slots 0 and 1.
            while (listview.SelectedItems.Count > 0)
            {
                listview.Items.Remove(listview.SelectedItems[0]);
            }
            // Every slot is cleared before the rebuild, so slots past the new row count do not
            // keep old addresses.
            for (int i = 0; i < 256; i++)
            {
                clearMacAddress(ref data_.globalcheck.mac[i]);
                BIT.setonebit(ref data_.globalcheck.mask, i, false);
            }
            for (int i = 0; i < listview.Items.Count; i++)
            {
                var item = listview.Items.GetItemAt(i) as DeviceItem;
                // Every row that parses back gets its mask bit set, whatever its earlier colour
                // was.
                if (convertStringToMacAddress(item.Mac, ref data_.globalcheck.mac[i]))
                    BIT.setonebit(ref data_.globalcheck.mask, i, true);
            }

            if (enable_events)
            {
                data_.visible = true;
                if (globaldevicedata.hdev != 0) fnPtrCommand(globaldevicedata.hdev, CMD.GLOBALCHECK_DATA, 0, 0, ref data_);
            }
        }

        private void Window_Closed(object sender, EventArgs e)
        {
        }

        private void openocascan_Click(object sender, RoutedEventArgs e)
        {
            // Passes data_ along with the scan command.
            if (globaldevicedata.hdev != 0) fnPtrCommand(globaldevicedata.hdev, CMD.OPEN_OCA_SCAAN, 0, 0, ref data_);
        }
    }
}
